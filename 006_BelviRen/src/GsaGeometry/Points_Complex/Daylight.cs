/*
 * Builds a daylight from one reference point: a cut point, a fill point, a daylight point, and two
 * links (cut and fill) that start at the reference point. In layout mode the three points are
 * placed at a fixed horizontal offset, with cut above and fill below by slope times offset. In
 * other modes, an offset-target value that resolves to a number puts the daylight point on the
 * target surface at that offset. Without one, CalcDaylight searches along the slope, and its hit
 * flags decide which of cut or fill moves and which points exist. All parameter values are strings
 * resolved through SaRtUtils.GetParamValue against the parent subassembly, reference point and
 * side.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen;
using BelviRen.Properties;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.Daylight)]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    public class Daylight : DaylightBase, IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// Parameters are kept as strings and resolved only when geometry is built; the constructor
        /// seeds a literal 1.0 offset, which SetDefaultValues can replace with the user setting.
        /// </summary>
        public Daylight() : base()
        {
            LayoutDeltaOffset = "1.0";
            OffsetTarget = string.Empty;
        }

        /// <summary>
        /// Copies the configured default delta offset into the string parameter via ToString, so
        /// its text follows the current culture.
        /// </summary>
        public void SetDefaultValues()
        {
            LayoutDeltaOffset = BelviRen.Properties.Settings.Default.DefaultDeltaOffset.ToString();
        }

        /// <summary>
        /// Horizontal distance from the reference point used to place the layout points; in other
        /// modes its sign also flips the upslope/downslope search direction.
        /// </summary>
        [Param("Layout Slope Offset", ParamAttribute.ParamTypeEnum.LayoutDeltaOffset, false, Category = "Layout Geometry")]
        public string LayoutDeltaOffset { get; set; }

        /// <summary>
        /// When this resolves to a number outside layout mode, the daylight search is skipped and
        /// the daylight point goes to TargetSurface at side times this value.
        /// </summary>
        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Daylight;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Always returns true; Points holds cut, fill, daylight in that order, Links holds cut
        /// then fill, and Shapes is null.
        /// </summary>
        public override bool GetGeometry
        (
            SaMode Mode, 
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, 
            out IEnumerable<ISaPointBase> Points, 
            out IEnumerable<ISaLinkBase> Links, 
            out IEnumerable<ISaShapeBase> Shapes
        )
        {
            bool Exists = false;
            // Exists reports whether the reference point is present; it is copied to every output
            // point and controls which placement branch runs.
            var fRefPoint = SaRtUtils.GetRefPoint()(RefPoint, out Exists);
            // Used as a sign multiplier for horizontal quantities, so the same parameters mirror
            // to the other side of the assembly.
            var SideValue = SaRtUtils.GetSide()();

            var fCutPoint = new SaPointBase();
            var fFillPoint = new SaPointBase();
            var fPoint = new SaPointBase();
            // int.Parse throws on non-numeric text, so the id parameters must hold plain integers
            // before geometry is built.
            fCutPoint.Id = int.Parse(CutPointId);
            fFillPoint.Id = int.Parse(FillPointId);
            fPoint.Id = int.Parse(PointId);
            fCutPoint.Codes = SaRtUtils.GetParamValue()(CutPointCodes,
                GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue);
            fFillPoint.Codes = SaRtUtils.GetParamValue()(FillPointCodes,
                GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue);
            fPoint.Codes = SaRtUtils.GetParamValue()(PointCodes,
                GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue);
            var fPoints = new SaPointBase[] { fCutPoint, fFillPoint, fPoint };
            foreach (var fPointB in fPoints)
            {
                fPointB.GeometryId = GeometryId;
                fPointB.SetGeom(this);
                fPointB.Exists = Exists;
            }

            // Both links get P0 set to the reference point in the loop below, and P1 set to the
            // cut or fill point, so each link runs from the reference point out to its own point.
            var fCutLink = new SaLinkBase();
            var fFillLink = new SaLinkBase();
            fCutLink.Id = int.Parse(CutLinkId);
            fFillLink.Id = int.Parse(FillLinkId);
            fCutLink.Codes = SaRtUtils.GetParamValue()(CutLinkCodes,
                GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue);
            fFillLink.Codes = SaRtUtils.GetParamValue()(FillLinkCodes,
                GetParentSubassembly(),
                SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue);
            fCutLink.P1 = fCutPoint;
            fFillLink.P1 = fFillPoint;
            fCutLink.LinkType = LinkTypeEnum.DaylightCut;
            fFillLink.LinkType = LinkTypeEnum.DaylightFill;
            var fLinks = new SaLinkBase[] { fCutLink, fFillLink };
            foreach (var fLink in fLinks)
            {
                fLink.P0 = fRefPoint;
                fLink.GeometryId = GeometryId;
            }
            fCutLink.LinkType = LinkTypeEnum.DaylightCut;
            fFillLink.LinkType = LinkTypeEnum.DaylightFill;

            // Base slope from the Slope parameter; outside layout mode a superelevation result
            // replaces it unless ResolveSuper returns NaN.
            double fSlope = 0.0;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue), out fSlope);
            if (Mode != SaMode.Layout)
            {
                // ResolveSuper receives the resolved Superelevation text, the current station and
                // the subassembly; NaN from it means no override.
                var fSlopeByUserSpecSuper = SaRtUtils.ResolveSuper()(SaRtUtils.GetParamValue()(Superelevation, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue),
                    GetParentSubassembly().GetSubassemblyRuntimeUtilities().GetCurrentStation()(),
                    GetParentSubassembly());
                if (!Double.IsNaN(fSlopeByUserSpecSuper))
                {
                    fSlope = fSlopeByUserSpecSuper;
                }
            }

            // NaN is the sentinel for "no target offset"; the branch choice below tests only for
            // it.
            double fOffsetByTargetOffsetParameter = Double.NaN;
            if (Mode != SaMode.Layout)
            {
                try
                {
                    var fOffsetByTargetOffsetParameterString = SaRtUtils.GetParamValue()(OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue);
                    // Empty text and text equal to NaN's own string form (compared in upper case)
                    // are treated as no target, before any parse is tried.
                    if (fOffsetByTargetOffsetParameterString != String.Empty && fOffsetByTargetOffsetParameterString.ToUpper() != Double.NaN.ToString().ToUpper())
                    {
                        double fOffsetByTargetOffsetParameter_Double = Double.NaN;
                        if (ConversionUtils.TryParseDouble(fOffsetByTargetOffsetParameterString, out fOffsetByTargetOffsetParameter_Double) &&
                            fOffsetByTargetOffsetParameter_Double != Double.NaN)
                        {
                            // The target is mirrored by side, e.g. a target of 12 on side -1 gives
                            // an offset of -12.
                            fOffsetByTargetOffsetParameter = SideValue * fOffsetByTargetOffsetParameter_Double;
                        }
                    }
                }
                catch(Exception)
                {
                    // Any exception while resolving or parsing the target restores the sentinel,
                    // so the code falls back to the daylight search instead of failing.
                    fOffsetByTargetOffsetParameter = Double.NaN;
                }
            }

            // Stays 0 if LayoutDeltaOffset does not parse, which in layout puts all three points
            // on the reference point's offset.
            double fDeltaOffset = 0.0;
            double fCurLayoutDeltaOffset = Double.NaN;
            if(ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SideValue), out fCurLayoutDeltaOffset))
            {
                fDeltaOffset = fCurLayoutDeltaOffset;
            }

            {
                // these calcs apply to both layout mode and survey mode
                if (Double.IsNaN(fOffsetByTargetOffsetParameter))
                {
                    // Layout mode: positions come from fixed values, with no surface search.
                    if (Mode == SaMode.Layout)
                    {
                        // With no reference point, outside a host for which GetHostIsSaS returns
                        // true, all three points collapse onto the reference point and are flagged
                        // as missing.
                        if (!Exists && !SaRtUtils.GetHostIsSaS()())
                        {
                            fCutPoint.FromPoint(fRefPoint.ToPoint());
                            fFillPoint.FromPoint(fRefPoint.ToPoint());
                            fPoint.FromPoint(fRefPoint.ToPoint());
                            fCutPoint.Exists = Exists;
                            fFillPoint.Exists = Exists;
                            fPoint.Exists = Exists;
                        }
                        else
                        {
                            // Example: delta 2, side -1, slope 0.5 gives offset (-2, 0) and rise
                            // (0, 1), so cut is at ref+(-2, 1), fill at ref+(-2, -1), daylight at
                            // ref+(-2, 0); Math.Abs keeps cut above fill for any slope sign.
                            var fOffset = new Vector(fDeltaOffset * SideValue, 0.0);
                            var fElevation = new Vector(0.0, Math.Abs(fSlope * fDeltaOffset));
                            fCutPoint.FromPoint(fRefPoint.ToPoint() + fOffset + fElevation);
                            fFillPoint.FromPoint(fRefPoint.ToPoint() + fOffset - fElevation);
                            fPoint.FromPoint(fRefPoint.ToPoint() + fOffset);
                            // The points keep their drawn positions, but a missing reference point
                            // is still recorded through SetActualExistsForCalcInSaS(false).
                            if (!Exists)
                            {
                                fCutPoint.SetActualExistsForCalcInSaS(false);
                                fFillPoint.SetActualExistsForCalcInSaS(false);
                                fPoint.SetActualExistsForCalcInSaS(false);
                            }
                        }
                    }
                    else
                    {
                        // Right side (positive) searches downslope and left searches upslope; a
                        // negative offset inverts this, e.g. side 1 with delta -1 gives an upslope
                        // search.
                        var fUseDownSlope = SideValue > 0;
                        if (fDeltaOffset < 0.0) fUseDownSlope = !fUseDownSlope; // when the offset is negative, we need to set the daylight look upslope for a slope of decreasing elevation - to the left, and downslope for increasing elevation, to the right

                        Point fPoint2 = new Point();
                        bool hitCut = false;
                        bool hitFill = false;
                        bool setOrigExists = false;
                        // CalcDaylight runs only with an existing reference point; otherwise every
                        // hit flag stays false and all points end on the reference point, flagged
                        // as missing.
                        if (Exists)
                        {
                            CalcDaylight
                            (
                                SaRtUtils, 
                                fRefPoint.ToPoint(), 
                                fSlope, 
                                fUseDownSlope, 
                                false,
                                out hitCut, 
                                out hitFill, 
                                out setOrigExists, 
                                out fPoint2
                            );
                        }
                        // All three start at the reference point, so only the point that was hit
                        // (cut before fill) moves to the found location.
                        fCutPoint.FromPoint(fRefPoint.ToPoint());
                        fFillPoint.FromPoint(fRefPoint.ToPoint());
                        fPoint.FromPoint(fRefPoint.ToPoint());  
                        if (hitCut)
                            fCutPoint.FromPoint(fPoint2);   
                        else if (hitFill)
                            fFillPoint.FromPoint(fPoint2);
                        // When setOrigExists is set, existence is decided by the surface instead:
                        // a reference point below TargetSurface at its own offset marks cut,
                        // otherwise fill.
                        if (setOrigExists)
                        {
                            var fTargetElevationAtOffset = SaRtUtils.GetElevationOnSurface()(TargetSurface, fRefPoint.ToPoint().X);
                            fCutPoint.Exists = fRefPoint.Elevation < fTargetElevationAtOffset;
                            fFillPoint.Exists = !fCutPoint.Exists;
                        }
                        else
                        {
                            fCutPoint.Exists = hitCut;
                            fFillPoint.Exists = hitFill;
                        }
                        // The daylight point exists only with a reference point and some outcome
                        // flag set, and only then moves to the location CalcDaylight returned.
                        fPoint.Exists = Exists && (hitCut || hitFill || setOrigExists);
                        if(fPoint.Exists)
                            fPoint.FromPoint(fPoint2);
                    }       
                }
                else
                {
                    // Only the daylight point is positioned in this branch, at the target offset
                    // and the TargetSurface elevation there; cut and fill are not repositioned.
                    fPoint.Offset = fOffsetByTargetOffsetParameter;
                    fPoint.Elevation = SaRtUtils.GetElevationOnSurface()(TargetSurface, fOffsetByTargetOffsetParameter);
                }
            }

            Points = fPoints;
            Links = fLinks;
            Shapes = null;

            return true;
        }
    }
}
