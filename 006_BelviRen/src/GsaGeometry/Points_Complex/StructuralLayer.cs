/*
 * Builds a layer cross-section that hangs from a reference point. A top outside point is placed by
 * width and cross slope, or by superelevation or offset and elevation targets. A lower inside and
 * a lower outside point are placed by depth and width deltas. GetGeometry reads the side and the
 * origin into shared fields, resolves each string parameter through SaRtUtils.GetParamValue, and
 * places the three points. It then builds up to four links and an optional closed shape, and can
 * collapse and hide them all. The id helpers (GetMy*, SetMy*, Offset*) keep point, link and shape
 * ids in the same order GetGeometry emits them, and the label methods format those ids with their
 * resolved codes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelviRen.GsaGeometry;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Utilities;
using SybeTraUiAttributes;

namespace BelviRen.GsaGeometry.Points_Complex
{

    /// <summary>
    /// Every parameter is kept as a string and only turned into a number inside GetGeometry by
    /// resolving it through GetParamValue. The inherited PointId, PointCodes, Slope and
    /// Superelevation describe the upper outside point.
    /// </summary>
    [System.Serializable()]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(BelviRen.Enumerations.GeometryTypeCodeEnum.StructuralLayer)]
    [GeometrySubcategory("Structural")]
    public class StructuralLayer : PointSlopeGeometryBase, IRequiresSetDefaultValuesInEditor
    {
        /// <summary>
        /// Returns the same code as the GeometryTypeCode attribute on the class.
        /// </summary>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return BelviRen.Enumerations.GeometryTypeCodeEnum.StructuralLayer;
        }

        /// <summary>
        /// Set at the start of each GetGeometry call by the reference point lookup. Every point and
        /// link built in that call copies it into Exists.
        /// </summary>
        protected bool OriginExists;
        /// <summary>
        /// Resolved reference point for the current GetGeometry call. All three points start here,
        /// and the inside and upper links attach to it directly.
        /// </summary>
        protected ISaPointBase Origin = new SaPointBase();
        /// <summary>
        /// Side multiplier from SaRtUtils.GetSide(), 1.0 until GetGeometry first runs. Horizontal
        /// parameters and slopes are multiplied by it, so with side -1 an UpperWidth of 3.6 becomes
        /// -3.6.
        /// </summary>
        protected double side = 1.0;


        public StructuralLayer() 
            : base()
        {
            // A blank LowerSlope makes the lower face reuse the upper slope in GetGeometry.
            LowerSlope = string.Empty;
            // Takes the DoNotUse enum name and keeps only the text after its last dot.
            LowerSuperelevation = Enum.GetName(typeof(BelviRen.Enumerations.SuperelevationTypeEnum), BelviRen.Enumerations.SuperelevationTypeEnum.DoNotUse).ToString().Split(".".ToCharArray()).Last();
            ElevationTarget = string.Empty;
            OffsetTarget = string.Empty;
            // These defaults place the top point 3.6 out, the lower outside point 0.001 short of
            // that, and the lower inside point 0.25 below the origin.
            UpperWidth = "3.6";
            LowerWidthDelta = "-0.001";
            LowerInnerWidthDelta = "0.0";
            Depth = "-0.25";
            LowerInsidePointCodes = string.Empty;
            // "-1" still parses as an int in GetGeometry. It is replaced once SetMyPointIds,
            // SetMyLinkIds or SetMyShapeIds hand out numbers.
            LowerInsidePointId = "-1";
            LowerLinkCodes = string.Empty;
            LowerLinkId = "-1";
            LowerOutsidePointCodes = string.Empty;
            LowerOutsidePointId = "-1";
            LowerSlope = string.Empty;
            // Replaces the DoNotUse value set above with the inherited Superelevation as it stands
            // after the base constructor, so upper and lower start with the same setting.
            LowerSuperelevation = Superelevation;
            UpperLinkCodes = string.Empty;
            UpperLinkId = "-1";

            InsideLinkCodes = string.Empty;
            InsideLinkId = "-1";
            // These Yes/No flags are read later by their first letter in any case; only a leading
            // 'y' means yes.
            OmitInsideLink = "No";
            OmitLowerLink = "No";
            OmitOutsideLink = "No";
            OmitShape = "No";
            OmitUpperLink = "No";
            OutsideLinkCodes = string.Empty;
            OutsideLinkId = "-1";
            ShapeCodes = string.Empty;
            ShapeId = "-1";
            // Only a value starting with 'r' in any case counts as Right; anything else gives the
            // left-hand link direction.
            TopLinkOrientation = "Right";
            CollapseAndHideOnZeroDepth = "No";
            CollapseAndHideOnZeroWidth = "No";
        }

        /// <summary>
        /// Clears LowerSlope so the lower face follows the upper Slope until a LowerSlope is given.
        /// </summary>
        public void SetDefaultValues()
        {
            LowerSlope = string.Empty;
        }

        /// <summary>
        /// This value is side-adjusted; i.e. in the xml it is not side adjusted but once it comes into the object it will be.
        /// </summary>
        [BelviRen.Param("Lower Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string LowerSlope { get; set; }
        /// <summary>
        /// Handled like the upper Superelevation, but it drives the lower face. A blank or DoNotUse
        /// value, or one that fails to parse, falls back to LowerSlope.
        /// </summary>
        [BelviRen.Param("Lower Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, false, Category = "Geometry")]
        public virtual string LowerSuperelevation { get; set; }

        /// <summary>
        /// Used when not blank and outside Layout mode. The resolved value is an absolute
        /// elevation, and the top point's rise becomes that elevation minus the origin elevation,
        /// replacing the slope-based rise.
        /// </summary>
        [BelviRen.Param("Upper Elevation Target Parameter Name", ParamAttribute.ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        /// <summary>
        /// Horizontal distance from the origin to the top point, multiplied by side. It is replaced
        /// when OffsetTarget resolves.
        /// </summary>
        [BelviRen.Param("Upper Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string UpperWidth { get; set; }

        /// <summary>
        /// Added, times side, to the upper width to give the lower outside point's offset; -0.001
        /// pulls that point 0.001 back toward the origin.
        /// </summary>
        [BelviRen.Param("Lower Outer Width Delta", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string LowerWidthDelta { get; set; }
        /// <summary>
        /// Moves the lower inside point horizontally and shortens the sloped lower run by the same
        /// amount, so the lower outside offset does not change.
        /// </summary>
        [BelviRen.Param("Lower Inner Width Delta", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string LowerInnerWidthDelta { get; set; }

        /// <summary>
        /// Used when not blank and outside Layout mode. The resolved value is an absolute offset,
        /// and Width becomes side times that value minus the origin offset.
        /// </summary>
        [BelviRen.Param("Upper Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }
        /// <summary>
        /// The id strings are parsed with int.Parse in GetGeometry, so a non-numeric id throws a
        /// FormatException there.
        /// </summary>
        [BelviRen.Param("Lower Inside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LowerInsidePointId { get; set; }
        [BelviRen.Param("Lower Inside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LowerInsidePointCodes { get; set; }
        [BelviRen.Param("Lower Outside Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LowerOutsidePointId { get; set; }
        [BelviRen.Param("Lower Outside Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LowerOutsidePointCodes { get; set; }

        /// <summary>
        /// The four links form the layer's edges: inside joins origin and lower inside, lower joins
        /// the two lower points, outside joins lower outside and top, and upper joins top and
        /// origin.
        /// </summary>
        [BelviRen.Param("Inside Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string InsideLinkId { get; set; }
        [BelviRen.Param("Inside Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string InsideLinkCodes { get; set; }
        [BelviRen.Param("Outside Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string OutsideLinkId { get; set; }
        [BelviRen.Param("Outside Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string OutsideLinkCodes { get; set; }
        [BelviRen.Param("Upper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string UpperLinkId { get; set; }
        [BelviRen.Param("Upper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string UpperLinkCodes { get; set; }
        [BelviRen.Param("Lower Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LowerLinkId { get; set; }
        [BelviRen.Param("Lower Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LowerLinkCodes { get; set; }

        /// <summary>
        /// An omitted link is not built at all, and omitting any of the four links also suppresses
        /// the shape.
        /// </summary>
        [BelviRen.Param("Omit Inside Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitInsideLink { get; set; }
        [BelviRen.Param("Omit Outside Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitOutsideLink { get; set; }
        [BelviRen.Param("Omit Upper Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitUpperLink { get; set; }
        [BelviRen.Param("Omit Lower Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitLowerLink { get; set; }

        /// <summary>
        /// Vertical distance from the origin to the lower inside point, with negative meaning
        /// below; it is not multiplied by side. ForceDepthDown can force it negative.
        /// </summary>
        [BelviRen.Param("Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string Depth { get; set; }

        [BelviRen.Param("Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
        public string ShapeId { get; set; }
        [BelviRen.Param("Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string ShapeCodes { get; set; }
        /// <summary>
        /// The shape is built only when all four links exist and this value does not start with
        /// 'y'.
        /// </summary>
        [BelviRen.Param("Omit Shape", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string OmitShape { get; set; }
        [BelviRen.Param("Top Link Orientation", ParamAttribute.ParamTypeEnum.BoolRightLeft, Category = "Logical Properties")]
        public string TopLinkOrientation { get; set; }
        /// <summary>
        /// Takes effect only when the resolved depth is exactly 0 and the lower outside and top
        /// points end at exactly the same elevation.
        /// </summary>
        [BelviRen.Param("Collapse And Hide On Zero Depth", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string CollapseAndHideOnZeroDepth { get; set; }
        /// <summary>
        /// Takes effect when the top point's offset exactly equals the origin offset.
        /// </summary>
        [BelviRen.Param("Collapse And Hide On Zero Width", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string CollapseAndHideOnZeroWidth { get; set; }

        /// <summary>
        /// We want the point name to be considered the upper outside name. We want the gui to show the name we choose so we use this to override the default display name
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="NewDisplayName"></param>
        /// <returns></returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            // Assumes an override; the final else clears it for any property not listed.
            bool doOverride = true;

            // The inherited point is the upper outside point, so its inherited properties are
            // relabelled "Upper ..." to set them apart from the Lower ones.
            if (propertyName == "PointId")
            {
                NewDisplayName = "Upper Outside Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Upper Outside Point Codes";
            }
            else if (propertyName == "Slope")
            {
                NewDisplayName = "Upper Slope";
            }
            else if (propertyName == "Superelevation")
            {
                NewDisplayName = "Upper Superelevation";
            }
            else
            {
                // An unlisted property keeps its own name and reports no override.
                NewDisplayName = propertyName;
                doOverride = false;
            }

            return doOverride;
        }


        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Derived types can return true to make GetGeometry use the negative of the absolute
        /// depth: a Depth of 0.25 becomes -0.25, while -0.25 stays -0.25.
        /// </summary>
        protected virtual bool ForceDepthDown()
        {
            return false;
        }

        /// <summary>
        /// Places the three points relative to the origin, then builds links and a shape from them.
        /// Always returns true. When the reference point does not exist, the points come back at
        /// the origin position with Exists false, and Links and Shapes stay null. A value that
        /// fails to parse leaves its variable at 0 or NaN.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // Side and origin go into fields first because every later resolution and placement
            // reads them.
            side = SaRtUtils.GetSide()();
            // OriginExists is written straight into the field as an out argument.
            this.Origin = SaRtUtils.GetRefPoint()(this.RefPoint, out this.OriginExists);


            #region Initialize return values

            double Width = 0;
            double UpperRise = 0;
            bool calculatedShape = false;

            // All three points start at the origin and are translated later; their Exists follows
            // the reference point.
            SaPointBase lowerInsidePoint = new SaPointBase();
            lowerInsidePoint.Exists = this.OriginExists;
            lowerInsidePoint.GeometryId = GeometryId;
            lowerInsidePoint.Id = int.Parse(LowerInsidePointId);
            lowerInsidePoint.FromPoint(this.Origin.ToPoint());
            lowerInsidePoint.SetGeom(this);
            SaPointBase lowerOutsidePoint = new SaPointBase();
            lowerOutsidePoint.Exists = this.OriginExists;
            lowerOutsidePoint.GeometryId = GeometryId;
            lowerOutsidePoint.Id = int.Parse(LowerOutsidePointId);
            lowerOutsidePoint.FromPoint(this.Origin.ToPoint());
            lowerOutsidePoint.SetGeom(this);
            // upper outside point
            SaPointBase topPoint = new SaPointBase();
            topPoint.Exists = this.OriginExists;
            topPoint.GeometryId = GeometryId;
            // The inherited PointId identifies the top (upper outside) point.
            topPoint.Id = int.Parse(PointId);
            topPoint.FromPoint(this.Origin.ToPoint());
            topPoint.SetGeom(this);


            //the order of these needs to be the same as the order in which they are set otherwise when background xml update is done, ids will be inconsistent
            Points = new ISaPointBase[] { lowerInsidePoint, lowerOutsidePoint, topPoint };
            // Links and Shapes stay null unless links are built below, so callers get null rather
            // than an empty list when the origin is missing or all four links are omitted.
            Links = null;
            Shapes = null;

            #endregion


            if (this.OriginExists)
            {
                // NaN marks a slope that never resolved. If it survives, every rise computed from
                // it is NaN too.
                double specifiedOutside = double.NaN;
                double specifiedInside = double.NaN;
                bool useOutsideSe = false;
                bool useInsideSe = false;
                // Point codes resolve in the same context as the numeric parameters: the parent
                // subassembly, reference point and side.
                lowerInsidePoint.Codes = this.OriginExists && !calculatedShape ? SaRtUtils.GetParamValue()(this.LowerInsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side) : string.Empty;
                lowerOutsidePoint.Codes = this.OriginExists && !calculatedShape ? SaRtUtils.GetParamValue()(this.LowerOutsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side) : string.Empty;
                topPoint.Codes = this.OriginExists && !calculatedShape ? SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side) : string.Empty;

                double distTemp = double.NaN;


                #region Get cross slope

                // Superelevation is consulted only outside Layout mode; in Layout the slopes
                // always come from Slope and LowerSlope.
                if (Mode != SaMode.Layout)
                {
                    // Skipped when the value is blank or when the DoNotUse enum name ends with it,
                    // as it does for "DoNotUse" itself.
                    if (this.Superelevation.Trim() != string.Empty && !Enum.GetName(typeof(BelviRen.Enumerations.SuperelevationTypeEnum), BelviRen.Enumerations.SuperelevationTypeEnum.DoNotUse).EndsWith(this.Superelevation))
                    {
                        // we are using Superelevation
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(this.Superelevation), this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                        {
                            // The flag stops Slope from replacing this value below. If parsing
                            // fails, the flag stays false and Slope is tried instead.
                            specifiedOutside = side * distTemp;
                            useOutsideSe = true;
                        }

                    }
                    if (this.LowerSuperelevation.Trim() != string.Empty && !Enum.GetName(typeof(BelviRen.Enumerations.SuperelevationTypeEnum), BelviRen.Enumerations.SuperelevationTypeEnum.DoNotUse).EndsWith(this.LowerSuperelevation))
                    {
                        // we are using Superelevation
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(this.LowerSuperelevation), this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                        {
                            // Same as the upper case, but for the lower face; success stops
                            // LowerSlope from being used.
                            specifiedInside = side * distTemp;
                            useInsideSe = true;
                        }

                    }
                }

                // Slope is the fallback. If it also fails to parse, specifiedOutside stays NaN.
                if (!useOutsideSe)
                {
                    // try slope
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Slope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                    {
                        specifiedOutside = side * distTemp;
                    }
                }
                if (!useInsideSe)
                {
                    // A blank LowerSlope copies the upper value, which is already side-adjusted
                    // and may itself have come from superelevation.
                    if (this.LowerSlope.Trim() == string.Empty)
                    {
                        // this.LowerSlope is not Specified; just copy Slope
                        specifiedInside = specifiedOutside;
                    }
                    else
                    {
                        // A non-blank LowerSlope that fails to parse leaves specifiedInside as
                        // NaN; it does not fall back to the upper slope.
                        if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LowerSlope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                        {
                            specifiedInside = side * distTemp;
                        }
                    }
                }
                #endregion


                #region Get Width

                // Multiplying by side puts the top point in that side's direction from the origin.
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.UpperWidth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                {
                    Width = side * distTemp;
                }

                // override by a target
                if (Mode != SaMode.Layout && OffsetTarget != string.Empty)
                {
                    // The target replaces the width entirely. With side 1, a target of 10.0 and an
                    // origin offset of 6.4, Width = 3.6.
                    if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(OffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                    {
                        Width = (side * distTemp) - this.Origin.Offset;
                    }
                }

                #endregion

                #region Calc Rise

                if (!calculatedShape)
                {
                    // Side cancels in this product. With side 1 and slope -0.02: 3.6 × -0.02 =
                    // -0.072. With side -1: -3.6 × 0.02 = -0.072. The drop therefore points the
                    // same way on both sides.
                    UpperRise = Width * specifiedOutside;
                }


                if (Mode != SaMode.Layout)
                {
                    if (ElevationTarget != string.Empty && ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(ElevationTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                    {
                        // For example, a target of 101.2 with an origin elevation of 101.0 gives a
                        // rise of 0.2, whatever the width and slope.
                        UpperRise = distTemp - this.Origin.Elevation;
                    }
                }

                #endregion

                // topPt is the top point's displacement from the origin.
                Vector topPt = new Vector(Width, UpperRise);

                double depth = 0;
                // Depth is purely vertical, so side is not applied.
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Depth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                {
                    depth = distTemp;
                }

                if (ForceDepthDown())
                {
                    depth = -1 * Math.Abs(depth);
                }

                double width2 = 0;
                // The inner delta is side-adjusted like the other horizontal values.
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LowerInnerWidthDelta, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                {
                    width2 = side * distTemp;
                }

                // botLeft is the lower inside point's displacement from the origin.
                Vector botLeft = new Vector(width2, depth);

                double width1 = 0;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LowerWidthDelta, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out distTemp))
                {
                    width1 = side * distTemp;
                }

                // calculate lower point
                if (!calculatedShape)
                {
                    // Width now measures the sloped lower run from lower inside to lower outside.
                    // The defaults give 3.6 - 0.001 - 0.0 = 3.599; with slope -0.02 the lower rise
                    // is -0.07198.
                    Width += width1;
                    Width -= width2;
                    UpperRise = Width * specifiedInside;
                }
                // botRight is measured from the lower inside point, so the lower outside point
                // gets botLeft + botRight. Its offset works out to the upper Width plus width1,
                // whatever width2 is.
                Vector botRight = new Vector(Width, UpperRise);



                if (!calculatedShape)
                {
                    // set points
                    lowerInsidePoint.Translate(botLeft);
                    // With the defaults and slope -0.02, relative to the origin: lower inside (0,
                    // -0.25), lower outside (3.599, -0.32198), top (3.6, -0.072).
                    lowerOutsidePoint.Translate(botLeft + botRight);
                    topPoint.Translate(topPt);

                    // Each flag is true only when its value starts with 'y' in any case; "No",
                    // blank or any other text keeps the link.
                    bool omitInside = OmitInsideLink.ToLower().StartsWith("y");
                    bool omitOutside = OmitOutsideLink.ToLower().StartsWith("y");
                    bool omitUpper = OmitUpperLink.ToLower().StartsWith("y");
                    bool omitLower = OmitLowerLink.ToLower().StartsWith("y");
                    // see if we should build links
                    if (!omitInside || !omitOutside || !omitUpper || !omitLower)
                    {
                        // The orientation decides each link's P0/P1 direction and the final order
                        // of the link list.
                        bool isLinkOrientationRight = TopLinkOrientation.ToLower().StartsWith("r");
                        List<ISaLinkBase> links = new List<ISaLinkBase>();
                        // Links are added in the order inside, lower, outside, upper; right
                        // orientation reverses that list afterwards.
                        if (!omitInside)
                        {
                            // build inside link
                            var inLink = new SaLinkBase();
                            inLink.Id = int.Parse(InsideLinkId);
                            inLink.Codes = SaRtUtils.GetParamValue()(InsideLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
                            inLink.GeometryId = this.GeometryId;
                            // A link is hidden when the geometry's IsHidden value starts with Y or
                            // T in any case.
                            inLink.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                            inLink.Exists = this.OriginExists;

                            // Right orientation chains origin → top → lower outside → lower inside
                            // → origin. Left runs the other way: origin → lower inside → lower
                            // outside → top → origin.
                            if (isLinkOrientationRight)
                            {
                                inLink.P1 = this.Origin;
                                inLink.P0 = lowerInsidePoint;
                            }
                            else
                            {
                                inLink.P0 = this.Origin;
                                inLink.P1 = lowerInsidePoint;
                            }
                            inLink.LinkType = LinkTypeEnum.Normal;
                            links.Add(inLink);
                        }
                        if (!omitLower)
                        {
                            // build lower link
                            var lowLink = new SaLinkBase();
                            // The lower link runs between the two lower points.
                            lowLink.Id = int.Parse(LowerLinkId);
                            lowLink.Codes = SaRtUtils.GetParamValue()(LowerLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
                            lowLink.GeometryId = this.GeometryId;
                            lowLink.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                            lowLink.Exists = this.OriginExists;
                            if (isLinkOrientationRight)
                            {
                                lowLink.P1 = lowerInsidePoint;
                                lowLink.P0 = lowerOutsidePoint;
                            }
                            else
                            {
                                lowLink.P0 = lowerInsidePoint;
                                lowLink.P1 = lowerOutsidePoint;
                            }
                            lowLink.LinkType = LinkTypeEnum.Normal;
                            links.Add(lowLink);
                        }
                        if (!omitOutside)
                        {
                            // build outside link
                            var outLink = new SaLinkBase();
                            // The outside link closes the right-hand edge between the lower
                            // outside point and the top point.
                            outLink.Id = int.Parse(OutsideLinkId);
                            outLink.Codes = SaRtUtils.GetParamValue()(OutsideLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
                            outLink.GeometryId = this.GeometryId;
                            outLink.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                            outLink.Exists = this.OriginExists;
                            if (isLinkOrientationRight)
                            {
                                outLink.P1 = lowerOutsidePoint;
                                outLink.P0 = topPoint;
                            }
                            else
                            {
                                outLink.P0 = lowerOutsidePoint;
                                outLink.P1 = topPoint;
                            }
                            outLink.LinkType = LinkTypeEnum.Normal;
                            links.Add(outLink);
                        }
                        if (!omitUpper)
                        {
                            // build upper link
                            var upLink = new SaLinkBase();
                            // The upper link joins the top point back to the origin, following the
                            // top surface.
                            upLink.Id = int.Parse(UpperLinkId);
                            upLink.Codes = SaRtUtils.GetParamValue()(UpperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
                            upLink.GeometryId = this.GeometryId;
                            upLink.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                            upLink.Exists = this.OriginExists;
                            if (isLinkOrientationRight)
                            {
                                upLink.P1 = topPoint;
                                upLink.P0 = this.Origin;
                            }
                            else
                            {
                                upLink.P0 = topPoint;
                                upLink.P1 = this.Origin;
                            }
                            upLink.LinkType = LinkTypeEnum.Normal;
                            links.Add(upLink);
                        }

                        if (isLinkOrientationRight)
                        {
                            // After reversal the list reads upper, outside, lower, inside. This
                            // matches GetMyLinkIds and SetMyLinkIds and the order the
                            // right-oriented chain is walked.
                            links.Reverse();
                        }

                        // Links is set only when at least one link is kept.
                        Links = links;


                        // build shape
                        if (!omitInside && !omitOutside && !omitUpper && !omitLower && !OmitShape.ToLower().StartsWith("y"))
                        {
                            // Reached only with all four links present, so the shape's link set is
                            // the full loop, in the final list order.
                            SaShapeBase shape = new SaShapeBase();
                            shape.GeometryId = this.GeometryId;
                            shape.Id = int.Parse(ShapeId);
                            shape.Codes = SaRtUtils.GetParamValue()(ShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());
                            shape.SetSaLinks(links);
                            Shapes = new ISaShapeBase[] { shape };
                        }

                    }

                    // apply collapse and hide
                    // now see if we need to hide it
                    bool collapseHide = false;
                    // Zero-depth collapse moves every point onto the origin, clears its codes and
                    // hides it. Elevations are compared with ==, so with Depth 0 and the other
                    // defaults at slope -0.02, -0.07198 differs from -0.072 and no collapse
                    // happens.
                    if (depth == 0 && lowerOutsidePoint.Elevation == topPoint.Elevation &&
                        this.CollapseAndHideOnZeroDepth.ToLowerInvariant().StartsWith("y"))
                    {
                        collapseHide = true;
                        var pt = this.Origin.ToPoint();
                        foreach (var p in Points)
                        {
                            p.FromPoint(pt);
                            p.Codes = string.Empty;
                            p.IsHidden = true;
                        }
                    }
                    else if (topPoint.Offset == this.Origin.Offset &&
                        this.CollapseAndHideOnZeroWidth.ToLowerInvariant().StartsWith("y"))
                    {
                        // Zero-width collapse hides all points and clears their codes but leaves
                        // them in place. The one exception is the lower outside point, which moves
                        // onto the lower inside point.
                        collapseHide = true;
                        var pt = this.Origin.ToPoint();
                        foreach (var p in Points)
                        {
                            p.Codes = string.Empty;
                            p.IsHidden = true;
                        }
                        lowerOutsidePoint.FromPoint(lowerInsidePoint.ToPoint());
                    }

                    // Either collapse also hides every built link, clears its codes and drops the
                    // shape.
                    if (collapseHide)
                    {
                        if (Links != null)
                        {
                            foreach (var l in Links)
                            {
                                l.Codes = string.Empty;
                                l.IsHidden = true;
                            }
                        }
                        if (Shapes != null)
                        {
                            Shapes = null;
                        }


                    }

                }
                else
                {
                    lowerInsidePoint.Exists = false;
                    lowerOutsidePoint.Exists = false;
                    topPoint.Exists = false;
                    Links = null;
                    Shapes = null;
                }

            }

            // Returns true on every path, including when the origin is missing.
            return true;
        }

        public override bool AllowAddLink()
        {
            return false;
        }

        /// <summary>
        /// Checks Id against the top, lower inside and lower outside ids in that order. The top
        /// point uses the base formatting; the lower points give "(id)" plus " Codes: ..." when
        /// codes are set. An unknown id gives an empty string, and with duplicate ids, such as both
        /// lower ids left at "-1", the first match wins.
        /// </summary>
        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            if (Id == this.PointId)
            {
                retVal = base.GetPointLabelText(Id, GetPointCodesMethod);
            }
            else if (Id == this.LowerInsidePointId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + this.LowerInsidePointId + ")");
                if (this.LowerInsidePointCodes.Trim() != string.Empty)
                {
                    // Codes resolve through GetParamValueGseLayout with a null point argument and
                    // 1.0 in the position where GetGeometry passes side.
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.LowerInsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LowerOutsidePointId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + this.LowerOutsidePointId + ")");
                if (this.LowerOutsidePointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.LowerOutsidePointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return retVal;
        }


        /// <summary>
        /// Same pattern with square brackets, e.g. "[5] Codes: ...". Ids are checked in the order
        /// inside, outside, upper, lower; the first match wins, and an unknown id gives an empty
        /// string.
        /// </summary>
        public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            if (Id == this.InsideLinkId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("[" + this.InsideLinkId + "]");
                if (this.InsideLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.InsideLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.OutsideLinkId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("[" + this.OutsideLinkId + "]");
                if (this.OutsideLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.OutsideLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.UpperLinkId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("[" + this.UpperLinkId + "]");
                if (this.UpperLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.UpperLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LowerLinkId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("[" + this.LowerLinkId + "]");
                if (this.LowerLinkCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.LowerLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return retVal;
        }

        /// <summary>
        /// The shape label uses braces, e.g. "{3}", plus its resolved codes when ShapeCodes is not
        /// blank.
        /// </summary>
        public override string GetShapeLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            if (Id == ShapeId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("{" + ShapeId + "}");
                if (this.ShapeCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(this.ShapeCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return retVal;
        }

        /// <summary>
        /// Same order as the Points array in GetGeometry and as SetMyPointIds: lower inside, lower
        /// outside, top.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            return new string[] { LowerInsidePointId, LowerOutsidePointId, PointId }.ToList();
        }
        /// <summary>
        /// Same order as SetMyLinkIds and as the reversed right-orientation link list.
        /// </summary>
        public override List<string> GetMyLinkIds()
        {
            return new string[] { UpperLinkId, OutsideLinkId, LowerLinkId, InsideLinkId }.ToList();
        }

        public override List<string> GetMyShapeIds()
        {
            return new string[] { ShapeId }.ToList();
        }

        /// <summary>
        /// After the base call, shifts each lower point id at or above StartAt by Offset;
        /// non-numeric ids are left alone. With Offset 3 and StartAt 10, 12 becomes 15, while 5 and
        /// -1 stay unchanged.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);
            int id = -1;
            if (int.TryParse(LowerInsidePointId, out id) && id >= StartAt)
            {
                id += Offset;
                this.LowerInsidePointId = id.ToString();
            }
            if (int.TryParse(LowerOutsidePointId, out id) && id >= StartAt)
            {
                id += Offset;
                this.LowerOutsidePointId = id.ToString();
            }
        }
        /// <summary>
        /// Applies the same rule to all four link ids, with no base call.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int id = -1;
            if (int.TryParse(this.InsideLinkId, out id) && id >= StartAt)
            {
                id += Offset;
                this.InsideLinkId = id.ToString();
            }
            if (int.TryParse(this.OutsideLinkId, out id) && id >= StartAt)
            {
                id += Offset;
                this.OutsideLinkId = id.ToString();
            }
            if (int.TryParse(this.LowerLinkId, out id) && id >= StartAt)
            {
                id += Offset;
                this.LowerLinkId = id.ToString();
            }
            if (int.TryParse(this.UpperLinkId, out id) && id >= StartAt)
            {
                id += Offset;
                this.UpperLinkId = id.ToString();
            }
        }
        /// <summary>
        /// Applies the same rule to the single shape id.
        /// </summary>
        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            int id = -1;
            if (int.TryParse(this.ShapeId, out id) && id >= StartAt)
            {
                id += Offset;
                this.ShapeId = id.ToString();
            }
        }

        /// <summary>
        /// Hands out consecutive ids from seed in Points order: seed 20 gives lower inside 20,
        /// lower outside 21, top 22.
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            LowerInsidePointId = seed.ToString();
            seed++;
            LowerOutsidePointId = seed.ToString();
            seed++;
            PointId = seed.ToString();
        }
        /// <summary>
        /// Seed 7 gives upper 7, outside 8, lower 9, inside 10, matching GetMyLinkIds.
        /// </summary>
        public override void SetMyLinkIds(int seed)
        {
            UpperLinkId = seed.ToString();
            seed++;
            OutsideLinkId = seed.ToString();
            seed++;
            LowerLinkId = seed.ToString();
            seed++;
            InsideLinkId = seed.ToString();
        }
        public override void SetMyShapeIds(int seed)
        {
            ShapeId = seed.ToString();
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// A blank UpperWidth or Depth each adds its resource message. Errors from the base class
        /// are appended after these.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> Errors = new List<string>();
            var errors = base.FindErrors();
            if (UpperWidth.Trim() == string.Empty)
            {
                Errors.Add(Properties.Resources.RequiredUpperWidthNotSpecified);
            }
            if (Depth.Trim() == string.Empty)
            {
                Errors.Add(Properties.Resources.RequiredDepthNotSpecified);
            }

            if (errors != null && errors.Count() > 0)
            {
                Errors.AddRange(errors);
            }


            return Errors;
        }
    }
}
