/*
 * Reads rail cant data for the current position and writes the track width, applied cant, pivot
 * and both rail elevation differences into named variables. It also writes two derived values: the
 * cross slope between the rails and the elevation change at the centerline. Unlike the other steps
 * here, the base geometry is built first and the variables are written after it. Writing happens
 * only outside Preview mode and only when the reference-point lookup reports hasRun. A separate
 * target records as text whether cant data was obtained.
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
    /// Listed in the Rail subcategory and limited to the professional feature set.
    /// </summary>
    [Serializable]
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.GetRailCantInfo)]
    [GeometrySubcategory("Rail")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class GetRailCantInfo : SingleVirtualPointFlowBase
    {
        #region CTOR

        /// <summary>
        /// All eight targets start empty, so FindErrors flags a new instance.
        /// </summary>
        public GetRailCantInfo()
        {
            this.TrackWidthVariableName = string.Empty;
            this.AppliedCantVariableName = string.Empty;
            this.PivotVariableName = string.Empty;
            this.LeftRailElevationDifferenceVariableName = string.Empty;
            this.RightRailElevationDifferenceVariableName = string.Empty;
            this.SlopeTargetVariableName = string.Empty;
            this.DeltaElevationAtCenterlineTargetVariableName = string.Empty;
            this.CANTDataRetrievedTargetVariableName = string.Empty;
        }

        #endregion

        #region PARAMS

        [Param("Track Width Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string TrackWidthVariableName { get; set; }

        [Param("Applied Cant Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string AppliedCantVariableName { get; set; }

        [Param("Pivot Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string PivotVariableName { get; set; }

        [Param("Left Rail Elevation Difference Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string LeftRailElevationDifferenceVariableName { get; set; }

        [Param("Right Rail Elevation Difference Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string RightRailElevationDifferenceVariableName { get; set; }

        [Param("Calculated Slope Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string SlopeTargetVariableName { get; set; }

        [Param("Delta Elevation At Centerline Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string DeltaElevationAtCenterlineTargetVariableName { get; set; }

        /// <summary>
        /// Receives "True" or "False", the bool's ToString text, depending on whether
        /// GetRailCantData returned data.
        /// </summary>
        [Param("Cant Data Retrieved Target Variable Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string CANTDataRetrievedTargetVariableName { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.GetRailCantInfo; }

        #endregion

        /// <summary>
        /// The base geometry is computed before any variable is set, so its points come before the
        /// writes.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            //We'll get the geometry of the results after the fact (simpler post-processing)
            var result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            var hasRun = false;
            var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out hasRun);

            if (hasRun && Mode != SaMode.Preview)
            {
                // The flag stays false when GetRailCantData returns null. In that case only the
                // retrieved-flag target is written.
                var var = false;

                var cantData = SaRtUtils.GetRailCantData()();
                if (cantData != null)
                {
                    var = true;

                    var sa = this.GetParentSubassembly();

                    // Each setter is called whether or not its target name is blank.
                    SaRtUtils.SetVariableValue()(this.TrackWidthVariableName, cantData.TrackWidth, sa);
                    SaRtUtils.SetVariableValue()(this.AppliedCantVariableName, cantData.AppliedCant, sa);
                    SaRtUtils.SetVariableValue()(this.PivotVariableName, cantData.Pivot, sa);
                    SaRtUtils.SetVariableValue()(this.LeftRailElevationDifferenceVariableName, cantData.LeftRailElevationDifference, sa);
                    SaRtUtils.SetVariableValue()(this.RightRailElevationDifferenceVariableName, cantData.RightRailElevationDifference, sa);
                    // Slope is the elevation difference between the rails divided by track width.
                    // A zero width gives NaN instead of a division by zero. Example: left 0, right
                    // 0.15, width 1.5 gives (0.15 - 0) / 1.5 = 0.1.
                    var railElevationChange = cantData.TrackWidth == 0
                                                   ? double.NaN
                                                  : (cantData.RightRailElevationDifference -
                                                     cantData.LeftRailElevationDifference)/cantData.TrackWidth;
                    SaRtUtils.SetVariableValue()(this.SlopeTargetVariableName, railElevationChange, sa);
                    // The centerline change is the mean of the two rail differences; with left 0
                    // and right 0.15 it is 0.075.
                    var deltaElevationAtCenterline =
                        (cantData.RightRailElevationDifference + cantData.LeftRailElevationDifference)/2;
                    SaRtUtils.SetVariableValue()(this.DeltaElevationAtCenterlineTargetVariableName,
                                                                  deltaElevationAtCenterline, sa);
                }
                // This target is written in every run that passes the mode and hasRun check,
                // whether or not data was found.
                SaRtUtils.SetVariableValue()(this.CANTDataRetrievedTargetVariableName, var.ToString(), GetParentSubassembly());
            }
            return result;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Duplicate names are removed first with the default case-sensitive string comparison,
        /// then whitespace-only ones are dropped. Names are not trimmed here.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            return new[]
            {
                TrackWidthVariableName, AppliedCantVariableName, PivotVariableName,
                LeftRailElevationDifferenceVariableName, RightRailElevationDifferenceVariableName,
                SlopeTargetVariableName, DeltaElevationAtCenterlineTargetVariableName
            }.Distinct().Where(s => !string.IsNullOrWhiteSpace(s)).ToArray();
        }

        /// <summary>
        /// Base errors are added only when the base returns a list. NoTargetVariablesSpecified is
        /// added when none of the listed names is set.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            var baseErrors = base.FindErrors();
            if (baseErrors != null)
                errors.AddRange(baseErrors);

            if (GetModifiedVariablesImplement().Count() == 0)
                errors.Add(Resources.NoTargetVariablesSpecified);

            return errors;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // Fixed label text, since the step draws no geometry of its own.
            return "GetRailCantInfo()";
        }
    }
}
