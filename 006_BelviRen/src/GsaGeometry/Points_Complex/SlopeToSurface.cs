/*
 * Computes one point that runs from the reference point at a slope until it meets a target
 * surface, or, in Construction mode, at a fixed layout offset. In Construction mode the point is
 * laid out LayoutDeltaOffset horizontally from the reference point along the slope. In other modes
 * a resolvable superelevation may replace the slope, the sign of the side-adjusted delta offset
 * picks the intersection direction flag, and IntersectSurface supplies the point. The point exists
 * only when the reference point exists and the chosen calculation succeeded. FindErrors rejects a
 * blank target surface name or one that carries the modifier text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Windows;
using BelviRen.Properties;
using BelviRen.Geometry.Extensions;
using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry.Points_Complex
{
    // ----------------------------------------------------------------------------------------
    // BelviRen.GsaGeometry.Points_Complex.SlopeToSurface
    // ----------------------------------------------------------------------------------------
    [Serializable]
    [GeometrySubcategory("Surface")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.SlopeToSurface)]
    public class SlopeToSurface : PointSlopeGeometryBase
    {
        public SlopeToSurface()
            : base()
        {
            // These are constructor defaults; SetDefaultValues replaces the delta offset and the
            // slope with values from the application settings.
            LayoutDeltaOffset = "1.0";
            TargetSurface = string.Empty;
        }

        public override void SetDefaultValues()
        {
            base.SetDefaultValues();
            LayoutDeltaOffset = BelviRen.Properties.Settings.Default.DefaultDeltaOffset.ToString();
            Slope = BelviRen.Properties.Settings.Default.DefaultSlope.ToString();
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> rtn_errors = new List<string>();
            IEnumerable<string> base_errors = base.FindErrors();
            if (TargetSurface.Trim() == string.Empty)
            {
                rtn_errors.Add(BelviRen.Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }
            // The name is trimmed and upper-cased before the check, so the modifier text is caught
            // in any letter case.
            if (TargetSurface.Trim().ToUpper().Contains(@"\\MOD["))
            {
                rtn_errors.Add(BelviRen.Properties.Resources.TargetSurfaceNoModifier);
            }
            // This class's own errors come first, then those of the base class.
            if ((base_errors != null) && (base_errors.Count() > 0))
            {
                rtn_errors.AddRange(base_errors);
            }
            return rtn_errors;
        }
        protected override  GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.SlopeToSurface;
        }

        [Param("Layout Delta Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        [Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
        public String TargetSurface { get; set; }



        public override bool GetGeometry(BelviRen.Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            bool bOk = false;



            // --------------------------------------------
            // REFERENCE POINT
            // --------------------------------------------
            bool exists = false;

            var rp = SaRtUtils.GetRefPoint()(RefPoint, out exists);

            SaPointBase spb = new SaPointBase();

            // pt starts with the reference point's coordinates and is moved only when a
            // calculation succeeds, so on failure the output keeps those coordinates.
            var pt = rp.ToPoint();

            // --------------------------------------------
            // SIDE
            // --------------------------------------------
            var side = SaRtUtils.GetSide()();

            // --------------------------------------------
            // SLOPE
            // --------------------------------------------
            double slope = 0.0;
            // The slope is resolved against PointId rather than RefPoint, then signed by side;
            // e.g. slope 0.5 on side -1 becomes -0.5.
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), side).ToString(), out slope);
            slope *= side;
            // --------------------------------------------
            // CALCULATE STEADY-STATE POINTS
            // --------------------------------------------
            if (Mode == BelviRen.Enumerations.SaMode.Construction)
            {
                double deltaOffset = double.NaN;
                if (CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), side).ToString(), out deltaOffset))
                {
                    // The delta offset is signed by side as well. On side -1 with delta 2 and
                    // slope 0.5, the slope becomes -0.5 and the delta -2, so X moves by -2 and Y
                    // by (-2)(-0.5) = +1.
                    deltaOffset *= SaRtUtils.GetSide()();
                    pt.X += deltaOffset;
                    pt.Y += deltaOffset * slope;
                    // bOk is set only when the delta offset parses; otherwise the point keeps the
                    // reference coordinates and does not exist.
                    bOk = true;
                }
            }
            else
            {
                if (exists)
                {
                    // --------------------------------------------
                    // SUPERELEVATION
                    // --------------------------------------------
                    string strSuper = SaRtUtils.GetParamValue()(this.Superelevation, this.GetParentSubassembly(),
                        SaRtUtils.GetPoint(), int.Parse(this.PointId), side).ToString();
                    double superSlope;
                    if (strSuper.Trim() != string.Empty)
                    {
                        superSlope = SaRtUtils.ResolveSuper()(strSuper, this.GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(), this.GetParentSubassembly());
                        // A non-NaN value from ResolveSuper at the current station replaces the
                        // slope exactly as returned, without the side factor that was applied to
                        // Slope.
                        if (!double.IsNaN(superSlope))
                        {
                            slope = superSlope;
                        }
                    }

                    // --------------------------------------------
                    // DELTA OFFSET
                    // --------------------------------------------
                    double deltaOffset = 0.0;
                    CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), side).ToString(), out deltaOffset);
                    // From here on only the sign of the side-adjusted delta offset matters; its
                    // size never reaches the intersection.
                    deltaOffset *= side;
                    // --------------------------------------------
                    // INTERSECT TARGET SURFACE
                    // --------------------------------------------
                    var targetPt = default(Point);
                    // A positive side-adjusted offset sets the flag, while zero or negative clears
                    // it and flips the slope. E.g. slope 0.5 and delta 1 on side -1 give slope
                    // -0.5 and offset -1, so the flag is false and the slope passed on is 0.5.
                    bool bCutOrFill = deltaOffset > 0.0;

                    if (!bCutOrFill)
                    {
                        slope *= -1;
                    }

                    // The intersection starts from the reference point's coordinates. If it fails,
                    // bOk is false and pt keeps those coordinates.
                    bOk = SaRtUtils.IntersectSurface()(TargetSurface, GetParentSubassembly(), rp.ToPoint(), slope, bCutOrFill, 1, out targetPt);
                    if (bOk)
                    {
                        pt.X = targetPt.X;
                        pt.Y = targetPt.Y;
                    }
                }
            }
            spb.Offset = pt.X;
            spb.Elevation = pt.Y;
            spb.Id = int.Parse(PointId);
            spb.GeometryId = GeometryId;
            // Codes are resolved against RefPoint, unlike the slope and offsets, which use
            // PointId.
            spb.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            spb.SetGeom(this);

            // A missing reference point always yields a non-existent point; otherwise existence
            // follows bOk.
            spb.Exists = exists ? bOk : false;

            Points = new ISaPointBase[] { spb };
            Shapes = null;
            Links = null;
            return true;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }
    }
}
