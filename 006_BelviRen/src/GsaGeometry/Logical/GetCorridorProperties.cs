/*
 * Copies the corridor's name and description into subassembly variables named by the user. Values
 * are fetched through the runtime's GetCorridorProperties delegate only outside Preview mode and
 * only when the reference-point lookup reports hasRun. The base class then builds the geometry,
 * and its virtual points are marked as variable-modifying flow points.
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
    [GeometryTypeCodeAttribute(GeometryTypeCodeEnum.GetCorridorProperties)]
    [GeometrySubcategory("Misc")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
    public class GetCorridorProperties : SingleVirtualPointFlowBase
    {
        #region CTOR

        /// <summary>
        /// Both targets start empty, so FindErrors flags a new instance until one is named.
        /// </summary>
        public GetCorridorProperties()
        {
            this.CorridorName = string.Empty;
            this.CorridorDescription = string.Empty;
        }

        #endregion

        #region PARAMS

        [Param("Corridor Name", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string CorridorName { get; set; }

        [Param("Corridor Description", BelviRen.ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string CorridorDescription { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.GetCorridorProperties; }

        /// <summary>
        /// Trimmed, non-blank names only. This step reports no parameters.
        /// </summary>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            var vars = new List<string>();
            if (!string.IsNullOrWhiteSpace(this.CorridorName))
                vars.Add(this.CorridorName.Trim());
            if (!string.IsNullOrWhiteSpace(this.CorridorDescription))
                vars.Add(this.CorridorDescription.Trim());

            return vars;
        }

        #endregion

        /// <summary>
        /// Base errors come first; RequiredVariablesNotSpecified is added when both names are
        /// blank.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            var errors = new List<string>();

            var baseErrors = base.FindErrors();
            errors.AddRange(baseErrors);

            // Needs at least one target variable. Base errors are included in the result.
            if (GetModifiedVariablesImplement().Count() == 0)
                errors.Add(Resources.RequiredVariablesNotSpecified);

            return errors;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var hasRun = false;
            var refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out hasRun);

            // Outside this branch no variable is written, but the base geometry is still built
            // below.
            if (Mode != SaMode.Preview && hasRun)
            {
                //Get the results out
                var corridorName = string.Empty;
                var corridorDescription = string.Empty;

                // Both strings go in empty by ref. Writes happen only when the delegate returns
                // true, and only to targets with a non-blank name.
                if (SaRtUtils.GetCorridorProperties()(ref corridorName, ref corridorDescription))
                {
                    if (!string.IsNullOrWhiteSpace(this.CorridorName))
                        SaRtUtils.SetVariableValue()(this.CorridorName, corridorName, GetParentSubassembly());
                    if (!string.IsNullOrWhiteSpace(this.CorridorDescription))
                        SaRtUtils.SetVariableValue()(this.CorridorDescription, corridorDescription, GetParentSubassembly());
                }
            }

            //We'll get the geometry of the results after the fact (simpler post-processing)
            var result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

            //Postprocessor requires this (e.g. where did an org point come from specified by an alt point with relative offset/elevation):
            if (Points != null && Points.Count() > 0)
            {
                // Virtual points are retyped as Flow_ModifyVariable.
                foreach (var point in Points)
                {
                    if (point.IsVirtual)
                        point.PointType = PointTypeEnum.Flow_ModifyVariable;
                }
            }

            return result;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override string GetNonGeometryLabelText() { return "GetCorridorProperties()"; }
    }
}
