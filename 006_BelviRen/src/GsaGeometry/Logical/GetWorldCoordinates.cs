/*
 * Reads the world coordinates of this element's reference point and writes northing, easting and
 * elevation into any of six named variable and parameter targets of the parent subassembly.
 * GetGeometry writes them only outside layout mode and only when the reference point query sets
 * hasJunk. It then always calls the base class for points and marks the virtual ones as
 * variable-modifying. FindErrors requires at least one of the six target names to be set.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry.Points;
using BelviRen.Properties;
using BelviRen.Utilities.Geometry.Links;

namespace BelviRen.GsaGeometry.Logical
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.GetWorldCoordinates)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometrySubcategory("Calculations")]
    public class GetWorldCoordinates : SingleVirtualPointFlowBase		
    {
        /// <summary>
        /// All six target names start empty, so FindErrors' comparisons with string.Empty treat an
        /// untouched element as having no target.
        /// </summary>
        public GetWorldCoordinates() 
            : base()
        {
            NorthingParamName = string.Empty;
            NorthingVariableName = string.Empty;
            EastingParamName = string.Empty;
            EastingVariableName = string.Empty;
            ElevationParamName = string.Empty;
            ElevationVariableName = string.Empty;
        }

        #region Public properties

        /// <summary>
        /// Receives the Y part of the world coordinate; easting takes X and elevation takes Z.
        /// </summary>
        [Param("Target Northing Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string NorthingVariableName { get; set; }

        [Param("Target Northing Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string NorthingParamName { get; set; }

        [Param("Target Easting Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string EastingVariableName { get; set; }

        [Param("Target Easting Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string EastingParamName { get; set; }

        [Param("Target Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ElevationVariableName { get; set; }

        [Param("Target Elevation Parameter Name", ParamAttribute.ParamTypeEnum.ParamName, Category = "Postback Result Targets")]
        public string ElevationParamName { get; set; }

        #endregion

        public override IEnumerable<string> FindErrors()
        {
            var oOut = new List<string>();
            var baseErrors = base.FindErrors();
            // The comparisons are with string.Empty exactly, so a name of only spaces counts as a
            // target; this error is listed before any from the base class.
            if (NorthingParamName == string.Empty 
                    && NorthingVariableName == string.Empty
                    && EastingParamName == string.Empty
                    && EastingVariableName == string.Empty
                    && ElevationParamName == string.Empty
                    && ElevationVariableName == string.Empty)
            {
                oOut.Add(Resources.NoTargetVariableOrParamSpecified);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                oOut.AddRange(baseErrors);
            }
            return oOut;
        }
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var hasJunk = false;
            var thisRefPoint = SaRtUtils.GetRefPoint()(RefPoint, out hasJunk);
            // Layout mode never writes coordinates; other modes write them only when GetRefPoint
            // set hasJunk.
            if (Mode != SaMode.Layout)
            {
                if(hasJunk)
                {
                    var wc = SaRtUtils.GetWorldCoordinates()(thisRefPoint);
                    var parentSubSub = GetParentSubassembly();
                    // All six setters are called every time, including for targets left empty; a
                    // point at X 1000, Y 2000, Z 50 gives northing 2000, easting 1000 and
                    // elevation 50 in both the variable and the parameter of each pair.
                    SaRtUtils.SetVariableValue()(NorthingVariableName, wc.Y, parentSubSub);
                    SaRtUtils.SetParamValue()(NorthingParamName, wc.Y, parentSubSub);
                    SaRtUtils.SetVariableValue()(EastingVariableName, wc.X, parentSubSub);
                    SaRtUtils.SetParamValue()(EastingParamName, wc.X, parentSubSub);
                    SaRtUtils.SetVariableValue()(ElevationVariableName, wc.Z, parentSubSub);
                    SaRtUtils.SetParamValue()(ElevationParamName, wc.Z, parentSubSub);
                }
            }
            // Runs in every mode, after any writes, so the base class's points are always produced
            // and the virtual ones retyped.
            var outVal = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
            if (Points != null && Points.Count() > 0)
            {
                foreach (var p in Points)
                {
                    if (p.IsVirtual)
                    {
                        p.PointType = PointTypeEnum.Flow_ModifyVariable;
                    }
                }
            }
            return outVal;
        }
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
        public override bool UseGetLabelText()
        {
            return true;
        }
        public override string GetNonGeometryLabelText()
        {
            return "GetWorldCoordinates()";
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.GetWorldCoordinates;
        }
    }
}
