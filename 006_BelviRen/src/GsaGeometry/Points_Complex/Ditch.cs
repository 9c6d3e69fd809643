/*
 * Fits a flat-bottomed ditch into the V formed by two slopes, one projected from each of two
 * reference points. After IntersectLines finds the apex, the ditch width is split between the two
 * slopes, giving two bottom points at equal elevation above or below the apex. Three links chain
 * reference 1, bottom 1, bottom 2, reference 2. If the slopes do not intersect, a reference point
 * is missing, or bounds are enforced and the bottom falls outside them, both bottom points
 * collapse onto reference 1. Id helpers keep DitchLinkId and DitchPt2Id in step with the inherited
 * ids, and label overrides cover the ditch-specific link and points.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.Ditch)]
    public class Ditch : IntersectSlopes
    {
        /// <summary>
        /// Ids start as "-1"; SetMyLinkIds and SetMyPointIds replace them with numbers derived from
        /// a seed.
        /// </summary>
        public Ditch()
            : base()
        {
            DitchLinkCodes = string.Empty;
            DitchLinkId = "-1";
            DitchWidth = "1.0";
            DitchPt2Codes = string.Empty;
            DitchPt2Id = "-1";
            ConstrainWithinBounds = "No";
        }

        /// <summary>
        /// Any value whose lower-case form starts with "y" turns on the bounds check.
        /// </summary>
        [Param("Constrain Within Bounds", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string ConstrainWithinBounds { get; set; }

        [Param("DitchLinkId", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string DitchLinkId { get; set; }

        [Param("Ditch Width", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string DitchWidth { get; set; }

        [Param("Ditch Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string DitchLinkCodes { get; set; }

        [Param("Ditch Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string DitchPt2Id { get; set; }

        [Param("Ditch Point 2 Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string DitchPt2Codes { get; set; }

        /// <summary>
        /// Renames three inherited properties for display; the return value is true only when one
        /// of them matched, and NewDisplayName is empty otherwise.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;
            if (propertyName == "PointId")
            {
                NewDisplayName = "Ditch Point 1 Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Ditch Point 1 Codes";
            }
            else if (propertyName == "RefPoint")
            {
                NewDisplayName = "Reference Point 1 Id";
            }

            return NewDisplayName != string.Empty;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Ditch;
        }

        /// <summary>
        /// Numbers follow the chain order, e.g. seed 10 gives Link1 10, ditch 11, Link2 12;
        /// GetMyLinkIds must list them in this same order.
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            Link1Id = seed.ToString();
            DitchLinkId = (seed + 1).ToString();
            Link2Id = (seed + 2).ToString();
        }

        /// <summary>
        /// e.g. seed 20 gives bottom point 1 id 20 and bottom point 2 id 21.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            PointId = seed.ToString();
            DitchPt2Id = (seed + 1).ToString();
        }

        /// <summary>
        /// Only an id that parses and is at least StartAt shifts, e.g. Offset 5, StartAt 11 turns
        /// 11 into 16 and leaves "-1" alone; the base shifts the inherited link ids.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int fLinkId = -1;
            if (int.TryParse(DitchLinkId, out fLinkId) && fLinkId >= StartAt)
            {
                fLinkId += Offset;
                DitchLinkId = fLinkId.ToString();
            }
            base.OffsetLinkIds(Offset, StartAt);
        }

        /// <summary>
        /// Same rule for the second bottom point; the base call shifts PointId and the other
        /// inherited point ids.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            int fPointId = -1;
            if (int.TryParse(DitchPt2Id, out fPointId) && fPointId >= StartAt)
            {
                fPointId += Offset;
                DitchPt2Id = fPointId.ToString();
            }
            base.OffsetPointIds(Offset, StartAt);
        }

        public override System.Collections.Generic.List<string> GetMyLinkIds()
        {
            List<string> fLinkIds = new List<string>(new string[] { Link1Id, DitchLinkId, Link2Id });
            return fLinkIds;
        }

        public override System.Collections.Generic.List<string> GetMyPointIds()
        {
            List<string> fPointIds = new List<string>(new string[] { PointId, DitchPt2Id });
            return fPointIds;
        }

        // IsGetGeometryImplemented() and GetGeometry() do the actual intersection
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry
        (
            SaMode Mode, 
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, 
            out IEnumerable<ISaPointBase> Points, 
            out IEnumerable<ISaLinkBase> Links, 
            out IEnumerable<ISaShapeBase> Shapes
        )
        {
            // Fallback slopes if parsing fails; these defaults are not multiplied by side, unlike
            // parsed values.
            var fSlope1 = BelviRen.Properties.Settings.Default.DefaultSlope;
            var fSlope2 = BelviRen.Properties.Settings.Default.DefaultSlope;

            var fRefPoint1Exists = false;
            var fInPoint = SaRtUtils.GetRefPoint()(RefPoint, out fRefPoint1Exists);

            var fRefPoint2Exists = false;
            var fInPt2 = SaRtUtils.GetRefPoint()(RefPoint2, out fRefPoint2Exists);

            var fLeft = fInPoint.ToPoint();
            var fRight = fInPt2.ToPoint();
            var fIntersection = new Point();
            var fDitchBottomLeft = new Point();
            var fDitchBottomRight = new Point();

            var fPoint1Base = new SaPointBase();
            var fPoint2Base = new SaPointBase();
            var fLink1Base = new SaLinkBase();
            var fLink2Base = new SaLinkBase();
            var fLink3Base = new SaLinkBase();

            Shapes = null;
            bool fIntersectionFailed = false;
            bool fOutsideBounds = false;

            // Both reference points are required; comparing with false is the same as requiring
            // true.
            if (fRefPoint1Exists && fRefPoint2Exists != false)
            {
                double fDTestSlope1 = 0.0;
                // Slopes are resolved with PointId as the point argument and multiplied by side so
                // they mirror across the assembly.
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope1, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), SaRtUtils.GetSide()()), out fDTestSlope1))
                {
                    fSlope1 = SaRtUtils.GetSide()() * fDTestSlope1;
                }

                fDTestSlope1 = 0.0;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope2, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), SaRtUtils.GetSide()()), out fDTestSlope1))
                {
                    fSlope2 = SaRtUtils.GetSide()() * fDTestSlope1;
                }

                // Case-insensitive "y" prefix reverses the direction of the second slope before
                // intersecting.
                if (FlipSlope2.ToLower().StartsWith("y"))
                {
                    fSlope2 = -fSlope2;
                }

                if (GsaGeometryHelper.IntersectLines(fLeft, fRight, fSlope1, fSlope2, out fIntersection))
                {
                    double fDTestDitchWidth = 0.0;

                    // +1 when reference 1 is left of reference 2, else -1; it sets the direction
                    // the width is laid out in and is passed as the side when resolving
                    // DitchWidth.
                    double toRight = 0;
                    if (fLeft.X < fRight.X)
                        toRight = 1.0;
                    else
                        toRight = -1.0;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DitchWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), toRight), out fDTestDitchWidth);

                    // tan(atan|s|) is |s|, so lowerWidth = W·|s2|/(|s1|+|s2|) is the part of the
                    // width on the slope-1 side and fHorizLowerLen is the rise along slope 1 over
                    // that part. Example: slopes 0.5 and 0.5, width 2 give lowerWidth 1 and rise
                    // 0.5.
                    double fAngle1 = Math.Abs(Math.Atan(fSlope1));
                    double fAngle2 = Math.Abs(Math.Atan(fSlope2));
                    double fLowerWidth = fDTestDitchWidth * Math.Tan(fAngle2) / (Math.Tan(fAngle1) + Math.Tan(fAngle2));
                    double fHorizLowerLen = fLowerWidth * Math.Tan(fAngle1);

                    // Go toward slope1 direction
                    double fYDir = 1;
                    // An apex below reference 1 means a downward V, so the flat bottom sits above
                    // the apex; an upward V puts it below.
                    if (fIntersection.Y < fLeft.Y)
                        fYDir = 1;
                    else
                        fYDir = -1;
                    // Continuing the example: toRight 1 and apex (10, 0) put the left bottom at
                    // (9, 0.5) and the right bottom at (11, 0.5).
                    fDitchBottomLeft.X = fIntersection.X - toRight * fLowerWidth;
                    fDitchBottomLeft.Y = fIntersection.Y + fYDir * fHorizLowerLen;

                    fDitchBottomRight.X = fDitchBottomLeft.X + toRight * fDTestDitchWidth;
                    fDitchBottomRight.Y = fDitchBottomLeft.Y;

                    // Bounds are the span between the two reference offsets; either bottom point
                    // outside that span sets fOutsideBounds.
                    if (ConstrainWithinBounds.ToLowerInvariant().StartsWith("y"))
                    {
                        var lowerx = fInPoint.Offset < fInPt2.Offset ? fInPoint.Offset : fInPt2.Offset;
                        var upperx = fInPoint.Offset > fInPt2.Offset ? fInPoint.Offset : fInPt2.Offset;
                        fOutsideBounds = fDitchBottomLeft.X < lowerx || fDitchBottomLeft.X > upperx || fDitchBottomRight.X < lowerx || fDitchBottomRight.X > upperx;
                    }
                }
                else
                {
                    fIntersectionFailed = true;
                }
            }
            else
            {
                fIntersectionFailed = true;
            }

            // Both bottom points are placed on reference point 1, giving zero-length ditch
            // geometry at that point.
            if (fIntersectionFailed || fOutsideBounds)
            {
                // Draw droplines when can't intersect slopes

                fDitchBottomLeft.X = fInPoint.Offset;
                fDitchBottomLeft.Y = fInPoint.Elevation;

                fDitchBottomRight.X = fInPoint.Offset;
                fDitchBottomRight.Y = fInPoint.Elevation;
            }

            double fSide = SaRtUtils.GetSide()();
            fPoint1Base.Offset = fDitchBottomLeft.X;
            fPoint1Base.Elevation = fDitchBottomLeft.Y;
            fPoint1Base.Id = int.Parse(PointId);
            fPoint1Base.GeometryId = GeometryId;
            fPoint1Base.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide);
            fPoint1Base.SetGeom(this);
            // Cleared only by a missing reference point or by falling outside bounds; a failed
            // intersection alone leaves Exists true with the points on reference 1.
            fPoint1Base.Exists = !fOutsideBounds && (!fRefPoint1Exists ? false : fRefPoint2Exists);

            fPoint2Base.Offset = fDitchBottomRight.X;
            fPoint2Base.Elevation = fDitchBottomRight.Y;
            fPoint2Base.Id = int.Parse(DitchPt2Id);
            fPoint2Base.GeometryId = GeometryId;
            fPoint2Base.Codes = SaRtUtils.GetParamValue()(DitchPt2Codes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide);
            fPoint2Base.SetGeom(this);
            fPoint2Base.Exists = !fOutsideBounds && (!fRefPoint1Exists ? false : fRefPoint2Exists);

            Points = new ISaPointBase[] { fPoint1Base, fPoint2Base };

            // Codes for all three links and both points are resolved with RefPoint and side,
            // unlike the slopes, which use PointId.
            fLink1Base.Id = int.Parse(Link1Id);
            fLink1Base.GeometryId = GeometryId;
            fLink1Base.Codes = SaRtUtils.GetParamValue()(Link1Codes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide);
            fLink1Base.P0 = fInPoint;
            fLink1Base.P1 = fPoint1Base;
            
            fLink2Base.Id = int.Parse(DitchLinkId);
            fLink2Base.GeometryId = GeometryId;
            fLink2Base.Codes = SaRtUtils.GetParamValue()(DitchLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide);
            fLink2Base.P0 = fPoint1Base;
            fLink2Base.P1 = fPoint2Base;
            
            fLink3Base.Id = int.Parse(Link2Id);
            fLink3Base.GeometryId = GeometryId;
            fLink3Base.Codes = SaRtUtils.GetParamValue()(Link2Codes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), fSide);
            fLink3Base.P0 = fPoint2Base;
            fLink3Base.P1 = fInPt2;
            
            // Links are shown only when IncludeLinks is exactly "YES" (any case) and both
            // reference points exist.
            if (IncludeLinks.ToUpperInvariant() != "YES" || !fRefPoint1Exists || !fRefPoint2Exists)
            {
                fLink1Base.Exists = false;
                fLink2Base.Exists = false;
                fLink3Base.Exists = false;
            }
            else if (fOutsideBounds)
            {
                // Link 1 runs straight to reference point 2
                fLink1Base.P1 = fInPt2;

                // Only the rerouted first link stays in place; the ditch bottom link and the link
                // to reference 2 are hidden.
                fLink2Base.Exists = false;
                fLink3Base.Exists = false;
            }

            // All three links are always returned; visibility is carried by each link's Exists
            // flag.
            Links = new ISaLinkBase[] { fLink1Base, fLink2Base, fLink3Base };

            Shapes = null;

            return true;
        }
        /// <summary>
        /// Always true.
        /// </summary>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// The ditch link label is "[id]", with " Codes: " plus the resolved codes appended when
        /// DitchLinkCodes is not blank; any other id is handled by the base implementation.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var linkLabelText = String.Empty;
            StringBuilder sb = null; 
            if (Id == DitchLinkId)
            {
                sb = new StringBuilder(); 
                sb = sb.Append("[" + DitchLinkId + "]");

                if (DitchLinkCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(DitchLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                linkLabelText = sb.ToString();
                sb.Length = 0;
                sb = null; 
            }
            else
            {
                linkLabelText = base.GetLinkLabelText(Id, GetPointCodesMethod);
            }

            return linkLabelText;
        }

        /// <summary>
        /// Labels use "(id)", with resolved codes appended when the point's code list is not blank;
        /// ids other than the two bottom points get an empty string, and the base method is not
        /// called.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var pointLabelText = String.Empty;
            if (Id == PointId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + PointId + ")");

                if (PointCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                pointLabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == DitchPt2Id)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + DitchPt2Id + ")");

                if (DitchPt2Codes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(DitchPt2Codes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                pointLabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return pointLabelText;
        }
    }
}
