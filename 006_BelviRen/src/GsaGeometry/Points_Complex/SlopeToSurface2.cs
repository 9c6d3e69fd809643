/*
 * Computes one point that runs from the reference point at a slope to a target surface; in
 * Construction mode it is laid out by a vertical delta instead of a horizontal one. Construction
 * mode raises the point by LayoutDeltaElevation and moves it horizontally by that rise divided by
 * the side-signed slope. Other modes let a resolvable superelevation replace the slope, pick the
 * intersection direction flag from whether the delta elevation and the slope share a sign, and
 * take the point from IntersectSurface. The point exists only when the reference point exists and
 * the chosen calculation succeeded. FindErrors checks the target surface name as SlopeToSurface
 * does.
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
    // BelviRen.GsaGeometry.Points_Complex.SlopeToSurface2
    // ----------------------------------------------------------------------------------------
    [Serializable]
    [GeometrySubcategory("Surface")]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.SlopeToSurface2)]
    public class SlopeToSurface2 : PointSlopeGeometryBase
    {
        public SlopeToSurface2()
            : base()
        {
            // This is the constructor default; SetDefaultValues in this class replaces only the
            // delta elevation, using the application settings.
            LayoutDeltaElevation = "1.0";
            TargetSurface = string.Empty;
        }

        public override void SetDefaultValues()
        {
            base.SetDefaultValues();
            LayoutDeltaElevation = BelviRen.Properties.Settings.Default.DefaultDeltaElevation.ToString();
        }

        public override IEnumerable<string> FindErrors()
        {
            List<string> rtn_errors = new List<string>();
            IEnumerable<string> base_errors = base.FindErrors();
            if (TargetSurface.Trim() == string.Empty)
            {
                rtn_errors.Add(BelviRen.Properties.Resources.RequiredTargetSurfaceNotSpecified);
            }
            // Upper-casing before the check catches the modifier text in any letter case; this
            // class's own errors come before the base errors.
            if (TargetSurface.Trim().ToUpper().Contains(@"\\MOD["))
            {
                rtn_errors.Add(BelviRen.Properties.Resources.TargetSurfaceNoModifier);
            }
            if ((base_errors != null) && (base_errors.Count() > 0))
            {
                rtn_errors.AddRange(base_errors);
            }
            return rtn_errors;
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.SlopeToSurface2;
        }

        [Param("Layout Delta Elevation", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaElevation { get; set; }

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

            // pt begins with the reference point's coordinates and keeps them whenever no
            // calculation succeeds.
            var pt = rp.ToPoint();

            // --------------------------------------------
            // SIDE
            // --------------------------------------------
            var side = SaRtUtils.GetSide()();

            // --------------------------------------------
            // SLOPE
            // --------------------------------------------
            double slope = 0.0;
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), side).ToString(), out slope);
            // The slope is signed by side; e.g. slope 0.5 on side -1 becomes -0.5. It is resolved
            // against PointId, while the codes later use RefPoint.
            slope *= side;
            // --------------------------------------------
            // CALCULATE STEADY-STATE POINTS
            // --------------------------------------------
            if (Mode == BelviRen.Enumerations.SaMode.Construction)
            {
                double deltaElevation = double.NaN;
                if (CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), side).ToString(), out deltaElevation))
                {
                    // The horizontal run for a rise dE along the slope is dE / slope; e.g. a rise
                    // of 1 at side-signed slope -0.5 moves Y by +1 and X by -2. The delta
                    // elevation itself is not signed by side.
                    pt.Y += deltaElevation;
                    if (slope != 0)
                    {
                        pt.X += deltaElevation / slope;
                        bOk = true;
                    }
                    else
                    {
                        // A zero slope gives no horizontal run for the rise, so the point is put
                        // back on the reference point and marked as failed.
                        pt = rp.ToPoint();
                        bOk = false;
                    }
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
                        // slope exactly as returned, without the side factor.
                        if (!double.IsNaN(superSlope))
                        {
                            slope = superSlope;
                        }
                    }

                    // --------------------------------------------
                    // DELTA ELEVATION
                    // --------------------------------------------
                    double deltaOffset = 0.0;
                    // deltaOffset holds the resolved LayoutDeltaElevation, and only its sign is
                    // used below.
                    CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), side).ToString(), out deltaOffset);

                    // --------------------------------------------
                    // INTERSECT TARGET SURFACE
                    // --------------------------------------------
                    var targetPt = default(Point);

                    // The flag is set when the delta and the slope are both positive or both
                    // negative; otherwise, including when either is zero, it is cleared and the
                    // slope is negated. E.g. delta 1 with slope -0.5 clears the flag and passes
                    // 0.5, while delta -1 with slope -0.5 sets it and passes -0.5.
                    bool bCutOrFill = (deltaOffset > 0.0 && slope > 0.0) || (deltaOffset < 0.0 && slope < 0.0);

                    if (!bCutOrFill)
                    {
                        slope *= -1;
                    }
                    // On success the intersection point replaces pt; on failure pt stays at the
                    // reference point and bOk marks the point as non-existent.
                    bOk = SaRtUtils.IntersectSurface()(TargetSurface, GetParentSubassembly(), rp.ToPoint(), slope, bCutOrFill, 1, out targetPt);
                    if (bOk)
                    {
                        pt.X = targetPt.X;
                        pt.Y = targetPt.Y;
                    }
                }
            }
            spb.FromPoint(pt); 
            spb.Id = int.Parse(PointId);
            spb.GeometryId = GeometryId;
            spb.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            spb.SetGeom(this);

            // Existence needs both the reference point and a successful calculation; in
            // Construction mode a zero slope or a delta that does not parse also yields false.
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
