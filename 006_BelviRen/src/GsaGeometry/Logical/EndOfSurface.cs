/*
 * Locates where a target surface ends, looking from a reference point outward on the subassembly's
 * side, or the other way when LookOpposite starts with Y. It posts the offset and elevation of
 * that end point into two named variables. In Sample mode it draws nothing of its own: the base
 * class builds the geometry, and a single returned point is only retagged as an end-of-surface
 * point, with the negative variant for the opposite look. In other modes it returns no points,
 * links or shapes and works only through the variable postbacks. FindErrors requires all three
 * names and rejects modifier syntax in them.
 */
namespace BelviRen.GsaGeometry.Logical
{
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen;
using System.Collections;
using System.Xml.Serialization;
using BelviRen.Autodesk.Civil.Runtime;
using System.Windows;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Diagnostics.Contracts;

    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.EndOfSurface)]
    [GeometrySubcategory("Surface")]
    public class EndOfSurface : SingleVirtualPointFlowBase
    {
        #region Constructor
        public EndOfSurface()
        {
            // Empty defaults make FindErrors report each missing name until the user fills it in;
            // LookOpposite starts as No.
            this.TargetSurface = string.Empty;
            this.OffsetVar = string.Empty;
            this.ElevationVar = string.Empty;
            this.LookOpposite = "No";
        }
        #endregion
        #region Properties
        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public string TargetSurface { get; set; }

        [Param("Set Offset Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string OffsetVar { get; set; }

        [Param("Set Elevation Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
        public string ElevationVar { get; set; }

        [Param("Look in Opposite Direction", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string LookOpposite { get; set; }
        #endregion
        #region public overrides
        public override IEnumerable<string> FindErrors()
        {
            var ErrList = new List<string>();
            var baseErrors = base.FindErrors();
            // Each name is checked twice: once for being blank after trimming, once for containing
            // a modifier.
            if (this.TargetSurface.Trim() == string.Empty)
            {
                ErrList.Add(BelviRen.Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }
            // Upper-casing first makes the match case-insensitive, so two backslashes followed by
            // mod[ in any letter case are rejected.
            if (this.TargetSurface.Trim().ToUpper().Contains("\\\\MOD["))
            {
                ErrList.Add(BelviRen.Properties.Resources.TargetSurfaceNoModifier);
            }
            if (this.OffsetVar.Trim() == string.Empty)
            {
                ErrList.Add(BelviRen.Properties.Resources.OffsetVariableNotSpecified);
            }
            if (this.OffsetVar.Trim().ToUpper().Contains("\\\\MOD["))
            {
                ErrList.Add(BelviRen.Properties.Resources.OffsetVariableNoModifier);
            }
            if (this.ElevationVar.Trim() == string.Empty)
            {
                ErrList.Add(BelviRen.Properties.Resources.ElevationVariableNotSpecified);
            }
            if (this.ElevationVar.Trim().ToUpper().Contains("\\\\MOD["))
            {
                ErrList.Add(BelviRen.Properties.Resources.ElevationVariableNoModifier);
            }

            // Base-class errors follow this class's own, so the surface and variable messages are
            // listed first.
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                ErrList.AddRange(baseErrors);
            }
            return ErrList;
        }
        #endregion
        #region overrides
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.EndOfSurface; }
        public override bool IsGetGeometryImplemented() { return true; }
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool hasValidSPoint = true;
            // -1 reverses the search direction below and selects the _Neg point type; any other
            // value keeps 1.
            var outputModifer = LookOpposite.ToUpper().StartsWith("Y") ? -1.00 : 1.00;
            if (Mode == SaMode.Sample)
            {
                hasValidSPoint = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);                
                // The point type is set only when the base returned exactly one point.
                if (Points.Count() == 1)
                {
                    var pt = Points.ElementAt(0);
                    pt.PointType = outputModifer > 0 ? PointTypeEnum.EndOfSurface : PointTypeEnum.EndOfSurface_Neg;
                }
            }
            else
            {
                Points = null;
                Links = null;
                Shapes = null;

                bool sPointExists = false;
                // When the reference point does not exist, nothing is posted and the method still
                // returns true.
                var sPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out sPointExists);

                // Side times modifier gives the sign: on side -1 with LookOpposite Yes, the
                // direction is -1 × -1 = 1.
                var searchDirection = SaRtUtils.GetSide()() * outputModifer;
                if (sPointExists)
                {
                    var eosPt = new Point();
                    try
                    {
                        // The sign of the last argument carries the search direction, and its size
                        // of float.MaxValue applies no finite limit on that side.
                        var surfacePts = SaRtUtils.GetSurfacePoints()(this.TargetSurface, this.GetParentSubassembly(), 0, searchDirection * (float.MaxValue));
                        if (surfacePts != null && surfacePts.Count() > 0)
                        {
                            // The last returned point is taken as the surface end. With null or no
                            // points, eosPt stays at (0, 0) and those values are posted.
                            eosPt = surfacePts.Last();
                        }
                    }
                    catch (Exception) { hasValidSPoint = false; }
                    // Any exception from the surface query clears the flag, which skips both
                    // postbacks and makes the method return false.
                    if (hasValidSPoint)
                    {
                        // X is multiplied by the side again, so an end found at X = -12.5 on side
                        // -1 posts an offset of 12.5.
                        SaRtUtils.SetVariableValue()(this.OffsetVar, eosPt.X * SaRtUtils.GetSide()(), this.GetParentSubassembly());
                        SaRtUtils.SetVariableValue()(this.ElevationVar, eosPt.Y, this.GetParentSubassembly());
                    }
                }
            }
            return hasValidSPoint;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        public override string GetNonGeometryLabelText()
        {
            // For example, a target named Surface1 looked at in the opposite direction gives
            // "EndOfSurface(-): Surface1".
            return "EndOfSurface" + (this.LookOpposite.ToUpper().StartsWith("Y") ? "(-)":string.Empty) + ": " + this.TargetSurface;
        }
        #endregion
    }
}
