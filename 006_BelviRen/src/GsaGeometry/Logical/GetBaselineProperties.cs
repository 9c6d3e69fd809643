/*
 * Copies properties of the current baseline into subassembly variables named by the user. These
 * are the alignment and profile names, the alignment, profile and region start and end stations,
 * and the profile minimum and maximum elevations. GetGeometry fetches them all in one call to the
 * runtime's GetBaselineProperties delegate. This happens only outside Preview mode and only once
 * the reference-point lookup reports hasRun, and only targets with a non-blank name are written.
 * The base class then builds the geometry, and its virtual points are retyped as
 * variable-modifying flow points. FindErrors requires at least one target name.
 */
using System;
using System.Collections.Generic;
using System.Linq;


using BelviRen.Enumerations;
using BelviRen.Misc;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using SybeTraUiAttributes;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// Listed in the Misc subcategory and limited to the professional feature set.
    /// </summary>
    [Serializable]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.GetBaselineProperties)]
    [GeometrySubcategory("Misc")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class GetBaselineProperties : SingleVirtualPointFlowBase
    {
        #region CTOR

        /// <summary>
        /// Every target starts empty, so a new instance fails FindErrors until at least one
        /// variable name is given.
        /// </summary>
        public GetBaselineProperties()
        {
            this.AlignmentName = string.Empty;
            this.ProfileName = string.Empty;
            this.AlignmentStartStation = string.Empty;
            this.AlignmentEndStation = string.Empty;
            this.ProfileStartStation = string.Empty;
            this.ProfileEndStation = string.Empty;
            this.ProfileMaxElevation = string.Empty;
            this.ProfileMinElevation = string.Empty;
            this.RegionStartStation = string.Empty;
            this.RegionEndStation = string.Empty;
        }

        #endregion

        #region PARAMS

        /// <summary>
        /// Each property in this region holds the name of a variable that receives one baseline
        /// value. If it is blank, that value is not written.
        /// </summary>
        [Param("Alignment Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string AlignmentName { get; set; }

        [Param("Profile Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ProfileName { get; set; }

        [Param("Alignment Start Station", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string AlignmentStartStation { get; set; }

        [Param("Alignment End Station", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string AlignmentEndStation { get; set; }

        [Param("Profile Start Station", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ProfileStartStation { get; set; }

        [Param("Profile End Station", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ProfileEndStation { get; set; }

        /// <summary>
        /// This target and the next receive the profile's elevation extremes, as doubles fetched
        /// with the stations.
        /// </summary>
        [Param("Profile Max. Elevation", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ProfileMaxElevation { get; set; }

        [Param("Profile Min. Elevation", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ProfileMinElevation { get; set; }

        /// <summary>
        /// The region stations come from the same delegate call as the alignment and profile
        /// values.
        /// </summary>
        [Param("Region Start Station", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string RegionStartStation { get; set; }

        [Param("Region End Station", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string RegionEndStation { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.GetBaselineProperties; }

        /// <summary>
        /// Whitespace-only names are skipped and the rest are trimmed. The list runs in alignment,
        /// profile, region order. The step writes no parameters, so it reports variables only.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            var vars = new List<string>();
            if (!string.IsNullOrWhiteSpace(this.AlignmentName))
                vars.Add(this.AlignmentName.Trim());
            if (!string.IsNullOrWhiteSpace(this.AlignmentStartStation))
                vars.Add(this.AlignmentStartStation.Trim());
            if (!string.IsNullOrWhiteSpace(this.AlignmentEndStation))
                vars.Add(this.AlignmentEndStation.Trim());

            if (!string.IsNullOrWhiteSpace(this.ProfileName))
                vars.Add(this.ProfileName.Trim());
            if (!string.IsNullOrWhiteSpace(this.ProfileStartStation))
                vars.Add(this.ProfileStartStation.Trim());
            if (!string.IsNullOrWhiteSpace(this.ProfileEndStation))
                vars.Add(this.ProfileEndStation.Trim());
            if (!string.IsNullOrWhiteSpace(this.ProfileMinElevation))
                vars.Add(this.ProfileMinElevation.Trim());
            if (!string.IsNullOrWhiteSpace(this.ProfileMaxElevation))
                vars.Add(this.ProfileMaxElevation.Trim());

            if (!string.IsNullOrWhiteSpace(this.RegionStartStation))
                vars.Add(this.RegionStartStation.Trim());
            if (!string.IsNullOrWhiteSpace(this.RegionEndStation))
                vars.Add(this.RegionEndStation.Trim());

            return vars;
        }

        #endregion

        /// <summary>
        /// Base errors come first, followed by the missing-target error when no variable name
        /// survives GetModifiedVariablesImplement.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            var baseErrors = base.FindErrors();
            errors.AddRange(baseErrors);

            // At least one target variable is required. Base errors are included in
            // the returned list.
            if (GetModifiedVariablesImplement().Count() == 0)
                errors.Add(Resources.RequiredVariablesNotSpecified);

            return errors;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var hasRun = false;
            // Nothing is fetched or written unless hasRun is true and the mode is not Preview.
            var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out hasRun);

            if (Mode != SaMode.Preview && hasRun)
            {
                //Get the results out
                var alignmentName = string.Empty;
                // These starting values go in by ref. If the delegate leaves one untouched, its
                // target receives NaN or an empty string.
                var alignmentStartStation = double.NaN;
                var alignmentEndStation = double.NaN;

                var profileName = string.Empty;
                var profileStartStation = double.NaN;
                var profileEndStation = double.NaN;
                var profileMinElevation = double.NaN;
                var profileMaxElevation = double.NaN;

                var regionName = string.Empty;
                var regionStartStation = double.NaN;
                var regionEndStation = double.NaN;

                // If the delegate returns false, no variable is set at all, not even those with
                // names given.
                if (SaRtUtils.GetBaselineProperties()(ref alignmentName, ref alignmentStartStation, ref alignmentEndStation,
                    ref profileName, ref profileStartStation, ref profileEndStation, ref profileMinElevation, ref profileMaxElevation,
                     ref regionName, ref regionStartStation, ref regionEndStation))
                {

                    //Set variables
                    if (!string.IsNullOrWhiteSpace(this.AlignmentName))
                        SaRtUtils.SetVariableValue()(this.AlignmentName, alignmentName, GetParentSubassembly());
                    // Each write is guarded by the same blank check that
                    // GetModifiedVariablesImplement uses, so only reported variables are written.
                    if (!string.IsNullOrWhiteSpace(this.AlignmentStartStation))
                        SaRtUtils.SetVariableValue()(this.AlignmentStartStation, alignmentStartStation, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.AlignmentEndStation))
                        SaRtUtils.SetVariableValue()(this.AlignmentEndStation, alignmentEndStation, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.ProfileName))
                        SaRtUtils.SetVariableValue()(this.ProfileName, profileName, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.ProfileStartStation))
                        SaRtUtils.SetVariableValue()(this.ProfileStartStation, profileStartStation, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.ProfileEndStation))
                        SaRtUtils.SetVariableValue()(this.ProfileEndStation, profileEndStation, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.ProfileMinElevation))
                        SaRtUtils.SetVariableValue()(this.ProfileMinElevation, profileMinElevation, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.ProfileMaxElevation))
                        SaRtUtils.SetVariableValue()(this.ProfileMaxElevation, profileMaxElevation, GetParentSubassembly());

                    // Region values are written under the same rule as the alignment and profile
                    // values above.
                    if (!string.IsNullOrWhiteSpace(this.RegionStartStation))
                        SaRtUtils.SetVariableValue()(this.RegionStartStation, regionStartStation, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.RegionEndStation))
                        SaRtUtils.SetVariableValue()(this.RegionEndStation, regionEndStation, GetParentSubassembly());
                }
            }

            //We'll get the geometry of the results after the fact (simpler post-processing)
            var result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            //Postprocessor requires this (e.g. where did an org point come from specified by an alt point with relative offset/elevation):
            if (Points != null && Points.Count() > 0)
            {
                // Virtual points from the base are marked as Flow_ModifyVariable; other points are
                // left as they are.
                foreach (var point in Points)
                {
                    if (point.IsVirtual)
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            }

            // The base result is returned whether or not the baseline properties were found.
            return result;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// The label is fixed text, because this step has no geometry of its own to describe.
        /// </summary>
        public override string GetNonGeometryLabelText() { return "GetBaselineProperties()"; }
    }
}
