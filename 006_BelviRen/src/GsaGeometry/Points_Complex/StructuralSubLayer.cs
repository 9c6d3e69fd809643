/*
 * Builds a structural sublayer below a reference point: two lower points are placed under the
 * origin point and tied to an upper outside reference point by up to three links, with an optional
 * closed shape. GetGeometry resolves the origin from RefPoint and the tie-in point from
 * UpperOutsidePointRef. It offsets both new points by a depth and inner-width vector, then moves
 * the outer point across the run to the tie-in using a slope taken from superelevation, from
 * Slope, or from the origin-to-tie-in grade. It can also collapse and hide the result. The id
 * methods keep point, link and shape ids in fixed orders that the seed and offset methods share,
 * and the label methods render those ids with their resolved codes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.ComponentModel;
using System.Windows;

using SybeTraAppUtils.Conversion;

using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Points_Complex
{
[Serializable()]
[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
[GeometrySubcategory("Structural")]
[GeometryTypeCode(GeometryTypeCodeEnum.StructuralSubLayer)]
public class StructuralSubLayer :
    PointSlopeGeometryBase,
    IRequiresSetDefaultValuesInEditor,
    IGeomWithRefPoints
{
    /// <summary>
    /// Returns the same type code that the GeometryTypeCode attribute on the class declares.
    /// </summary>
    protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.StructuralSubLayer; }


    #region Fields

    /// <summary>
    /// Set by GetGeometry through the out argument of the reference point lookup. Geometry is
    /// computed only when this flag and TieInPtExists are both true.
    /// </summary>
    protected bool OriginExists;
    /// <summary>
    /// Tells whether UpperOutsidePointRef resolved to a point during the last GetGeometry call.
    /// </summary>
    protected bool TieInPtExists;

    /// <summary>
    /// Replaced on every GetGeometry call by the point resolved from RefPoint. Both lower points
    /// start at its location.
    /// </summary>
    protected ISaPointBase Origin = new SaPointBase();
    /// <summary>
    /// Replaced on every GetGeometry call by the point resolved from UpperOutsidePointRef. The
    /// outside link ends on this point.
    /// </summary>
    protected ISaPointBase TieInPt = new SaPointBase();
    /// <summary>
    /// Multiplier read from SaRtUtils.GetSide in GetGeometry. It is applied to the superelevation,
    /// Slope and both width-delta values, but not to Depth. It stays 1.0 until the first
    /// GetGeometry call.
    /// </summary>
    protected double side = 1.0;

    #endregion

    #region Constructor

    /// <summary>
    /// Every parameter is kept as a string and parsed only inside GetGeometry through
    /// GetParamValue, so the defaults here are text. The "-1" ids still pass int.Parse until the
    /// SetMy*Ids methods assign seeded ids.
    /// </summary>
    public StructuralSubLayer()
    {
        // A blank Slope makes GetGeometry fall back to the grade between the origin and the tie-in
        // point. AllowEmptySlopeField permits this.
        this.Slope = string.Empty;

        LowerWidthDelta = "-0.001";
        LowerInnerWidthDelta = "0.0";
        // With the default depth of -0.25, both lower points sit 0.25 below the origin's
        // elevation, because the depth becomes the vertical part of the inner offset vector.
        Depth = "-0.25";

        // --------------------

        this.LowerInsidePointCodes = string.Empty;
        this.LowerInsidePointId = "-1";

        this.LowerLinkCodes = string.Empty;
        this.LowerLinkId = "-1";

        this.UpperLinkIds = "";

        this.InsideLinkCodes = string.Empty;
        this.InsideLinkId = "-1";

        this.OmitInsideLink = "No";
        this.OmitLowerLink = "No";
        this.OmitOutsideLink = "No";
        this.OmitShape = "No";

        this.OutsideLinkCodes = string.Empty;
        this.OutsideLinkId = "-1";

        this.ShapeCodes = string.Empty;
        this.ShapeId = "-1";

        this.UpperOutsidePointRef = "-1";

        this.CollapseAndHideOnZeroDepth = "No";
        this.CollapseAndHideOnZeroWidth = "No";
    }

    #endregion

    #region IRequiresSetDefaultValuesInEditor

    /// <summary>
    /// Clears Slope, so a geometry created in the editor starts out following the origin-to-tie-in
    /// grade.
    /// </summary>
    public void SetDefaultValues()
    {
        this.Slope = string.Empty;
    }

    #endregion

    #region "Parameters"

    /// <summary>
    /// After the side multiplier, this value is added to the horizontal run of the outer point.
    /// That point therefore ends at the tie-in offset plus this delta.
    /// </summary>
    [Param("Lower Outer Width Delta", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
    public string LowerWidthDelta
    {
        get;
        set;
    }

    /// <summary>
    /// Shifts both lower points sideways from the origin and is also subtracted from the run. As a
    /// result it moves only the inner point's final offset.
    /// </summary>
    [Param("Lower Inner Width Delta", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
    public string LowerInnerWidthDelta { get; set; }

    #region Point Identity

    [Param("Lower Inside Point Id",
        ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
    public string LowerInsidePointId { get; set; }

    #endregion

    #region Codes

    [Param("Lower Inside Point Codes",
        ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
    public string LowerInsidePointCodes { get; set; }

    #endregion

    #region Link Identity

    [Param("Inside Link Id",
        ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
    public string InsideLinkId { get; set; }

    #endregion

    #region Codes

    [Param("Inside Link Codes",
        ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
    public string InsideLinkCodes { get; set; }

    #endregion

    [Param("Outside Link Id",
        ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
    public string OutsideLinkId { get; set; }

    #region Codes

    [Param("Outside Link Codes",
        ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
    public string OutsideLinkCodes { get; set; }

    #endregion

    /// <summary>
    /// Comma-separated link ids. Each one is resolved through GetLink and appended to the shape's
    /// boundary when all three own links exist.
    /// </summary>
    [Param("Upper Link Ids", ParamAttribute.ParamTypeEnum.LinkIdList, false, Category = "_References")]
    public string UpperLinkIds { get; set; }

    #region Lower Link Identity

    [Param("Lower Link Id",
        ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
    public string LowerLinkId { get; set; }

    #endregion

    #region Codes

    [Param("Lower Link Codes",
        ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
    public string LowerLinkCodes { get; set; }

    #endregion

    [Param("Omit Inside Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
    public string OmitInsideLink { get; set; }

    [Param("Omit Outside Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
    public string OmitOutsideLink { get; set; }

    [Param("Omit Lower Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
    public string OmitLowerLink { get; set; }

    [Param("Depth", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
    public string Depth { get; set; }

    #region Shape Identity

    [Param("Shape Id",
        ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
    public string ShapeId { get; set; }

    #endregion

    #region Codes

    [Param("Shape Codes",
        ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
    public string ShapeCodes { get; set; }

    #endregion

    [Param("Omit Shape", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
    public string OmitShape { get; set; }

    /// <summary>
    /// When the text starts with "y", a zero depth whose outer point lands level with the tie-in
    /// point collapses both points onto the origin and hides everything.
    /// </summary>
    [Param("Collapse And Hide On Zero Depth",
        ParamAttribute.ParamTypeEnum.BoolYesNo,
        Category = "Logical Properties")]
    public string CollapseAndHideOnZeroDepth { get; set; }

    /// <summary>
    /// When the text starts with "y", a tie-in point at the origin's offset hides the points and
    /// links and stacks the outer point on the inner one.
    /// </summary>
    [Param("Collapse And Hide On Zero Width",
        ParamAttribute.ParamTypeEnum.BoolYesNo,
        Category = "Logical Properties")]
    public string CollapseAndHideOnZeroWidth { get; set; }

    /// <summary>
    /// Point id whose resolved point becomes TieInPt. GetMyRefPointIds also reports it.
    /// </summary>
    [Param("Upper Outside Point Ref", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
    public string UpperOutsidePointRef { get; set; }
    #endregion

    #region GetPropertyDisplayNameOverride
    /// <summary>
    /// Renames the inherited point, slope and superelevation properties with a "Lower" prefix,
    /// because the inherited PointId is the lower outside point built in GetGeometry. Any other
    /// name is returned unchanged with false.
    /// </summary>
    public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
    {
        bool retVal = true;
        switch (propertyName)
        {
            case "PointId":
                NewDisplayName = @"Lower Outside Point Id";
                break;
            case "PointCodes":
                NewDisplayName = @"Lower Outside Point Codes";
                break;
            case "Slope":
                NewDisplayName = @"Lower Slope";
                break;
            case "Superelevation":
                NewDisplayName = @"Lower Superelevation";
                break;

            default:
                NewDisplayName = propertyName;
                retVal = false;
                break;
        }

        return retVal;
    }
    #endregion

    #region GetGeometry

    /// <summary>
    /// Indicates whether the GetGeometry method is implemented
    /// subassembly
    /// </summary>
    /// <returns>True or False</returns>
    public override bool IsGetGeometryImplemented() { return true; }

    /// <summary>
    /// Hook for subclasses. When it returns true, GetGeometry forces the parsed depth to be
    /// negative whatever sign was entered.
    /// </summary>
    protected virtual bool ForceDepthDown() { return false; }

    /// <summary>
    /// Lets Slope stay blank, which selects the computed origin-to-tie-in grade in GetGeometry.
    /// </summary>
    protected override bool AllowEmptySlopeField() { return true; }

    /// <summary>
    /// Perform any computations on this subassembly required to obtain its
    /// 3D representation constructed from points and links.
    /// </summary>
    /// <param name="Points">Referenced points constructed by this subassembly</param>
    /// <param name="Links">Referenced links constructed by this subassembly</param>
    /// <param name="Shapes">Referenced shapes constructed by this subassembly</param>
    /// <returns>True if successful, False otherwise</returns>
    public override bool GetGeometry(
                            SaMode Mode,
                            SubassemblyRuntimeUtilities SaRtUtils,
                            out IEnumerable<ISaPointBase> Points,
                            out IEnumerable<ISaLinkBase> Links,
                            out IEnumerable<ISaShapeBase> Shapes)
    {
        // GetSide returns a delegate, which is invoked at once. The result is stored in the field
        // so later steps use the same multiplier.
        side = SaRtUtils.GetSide()();

        // Assigns both Origin and OriginExists in one lookup.
        this.Origin = SaRtUtils.GetRefPoint()(this.RefPoint, out this.OriginExists);

        double offset = 0;
        double elevation = 0;
        double signed_slope = 0;
        bool force_superelevation = false;

        // The inner lower point. It starts on the origin and inherits the origin's existence flag.
        // int.Parse throws if LowerInsidePointId is not an integer.
        SaPointBase pBase0 = new BelviRen.SaGeometryBase.SaPointBase();
        pBase0.Exists = this.OriginExists;
        pBase0.GeometryId = this.GeometryId;
        pBase0.Id = int.Parse(this.LowerInsidePointId);
        pBase0.FromPoint(this.Origin.ToPoint());
        pBase0.SetGeom(this);

        // The outer lower point, identified by the inherited PointId. It also starts on the
        // origin.
        SaPointBase pBase1 = new BelviRen.SaGeometryBase.SaPointBase();
        pBase1.Exists = this.OriginExists;
        pBase1.GeometryId = this.GeometryId;
        pBase1.Id = int.Parse(this.PointId);
        pBase1.FromPoint(this.Origin.ToPoint());
        pBase1.SetGeom(this);

        this.TieInPt = SaRtUtils.GetRefPoint()(this.UpperOutsidePointRef, out this.TieInPtExists);
        // Both points are returned even when a reference point is missing. In that case they stay
        // on the origin, and Links and Shapes stay null.
        Points = new SaPointBase[] { pBase0, pBase1 };
        Links = null;
        Shapes = null;

        // Everything below needs both the origin and the tie-in point. Without either one, no
        // offsets, links or shape are produced.
        if (this.OriginExists && this.TieInPtExists)
        {   //-------------------------------------------------------------

            double myslope = double.NaN;
            double offsetdelta_lw = double.NaN;
            bool use_superelevation = false;

            // Point codes are resolved with RefPoint parsed as an integer, so a non-numeric
            // RefPoint throws here.
            pBase0.Codes = ((this.OriginExists && !(force_superelevation)) ? SaRtUtils.GetParamValue()(LowerInsidePointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side) : string.Empty);
            pBase1.Codes = ((this.OriginExists && !(force_superelevation)) ? SaRtUtils.GetParamValue()(PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side) : string.Empty);

            double v = double.NaN;
            // In OpenViewDesign mode superelevation is never consulted, so the slope comes from
            // Slope or from the computed grade.
            if (Mode != SaMode.OpenViewDesign)
            {
                // Superelevation wins only when it is non-blank, is not a suffix of the DoNotUse
                // enum name, and its resolved value parses as a number.
                if (  (this.Superelevation.Trim() != string.Empty) &&
                      (SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(this.Superelevation) == false) &&
                      ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(this.Superelevation), this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out v))
                {
                        myslope = side * v;
                        use_superelevation = true;
                }
            }

            // Despite its name, this holds the elevation rise from the origin to the tie-in point,
            // while offset holds the horizontal run.
            offsetdelta_lw = this.TieInPt.Elevation - this.Origin.Elevation;
            offset = this.TieInPt.Offset - this.Origin.Offset;

            // Geometric grade from the origin to the tie-in point. For example, origin (0, 10) and
            // tie-in (4, 11) give 1 / 4 = 0.25. A zero run yields 0 instead of dividing by zero.
            // Side is not applied, because the sign already comes from the coordinates.
            signed_slope = ((offset == 0) ? 0 : (offsetdelta_lw / offset));
            // Order of precedence is superelevation, then a parsable Slope, then the computed
            // grade. A non-blank Slope that fails to parse leaves myslope as NaN, which carries
            // into the outer point's elevation.
            if (use_superelevation == false)
            {
                if (Slope.Trim() == string.Empty)
                {
                    myslope = signed_slope;
                }
                else if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out v))
                {
                    myslope = side * v;
                }
            }

            double offsetdelta_d = 0;
            v = double.NaN;
            // A Depth that does not parse leaves the vertical offset at 0.
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Depth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out v))
            {
                offsetdelta_d = v;
            }

            if (ForceDepthDown())
            {
                offsetdelta_d = -1.0 * Math.Abs(offsetdelta_d); // New in v 6.0.5183
            }
 
            double _lowerInnerWidthDelta = 0;
            v = double.NaN;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LowerInnerWidthDelta, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out v))
            {
                // The inner width delta is signed by side. An unparsable value contributes 0.
                _lowerInnerWidthDelta = side * v;
            }
            // Offset applied to both lower points: x is the inner width delta and y is the depth.
            Vector lowerinneroffsetdelta = new Vector(_lowerInnerWidthDelta, offsetdelta_d);

            double _lowerWidthDelta = 0;
            v = double.NaN;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LowerWidthDelta, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out v))
            {
                _lowerWidthDelta = side * v;
            }

            if (force_superelevation == false)
            {
                // Worked example with origin offset 0, tie-in offset 3, side 1, lower width delta
                // -0.001 and inner delta 0.5. The run is 3 - 0.001 - 0.5 = 2.499. Added to the
                // inner shift of 0.5, the outer point lands at offset 2.999.
                offset += _lowerWidthDelta;
                offset -= _lowerInnerWidthDelta;

                // The rise across the run follows the chosen slope. A run of 2.499 at slope 0.25
                // gives about 0.625 above the inner point.
                elevation = offset * myslope;
            }

            Vector uppersurfaceoffsetdelta = new Vector(offset, elevation);
            //-----------------------------------------------------------------------

            // Create the regular, non-collapsed geometry
            if (force_superelevation == false)
            {   /// In non-collapsed geometry mode

                // The inner point moves by depth and inner width only. The outer point then adds
                // the run and rise on top of that.
                pBase0.Translate(lowerinneroffsetdelta);
                pBase1.Translate(lowerinneroffsetdelta + uppersurfaceoffsetdelta);

                // Each omit flag is true when its text begins with "y", in any case.
                var o_i_l = OmitInsideLink.ToLower().StartsWith("y");
                var o_o_l = OmitOutsideLink.ToLower().StartsWith("y");
                var o_l_l = OmitLowerLink.ToLower().StartsWith("y");
                var o_all = o_i_l && o_o_l && o_l_l;

                // When all three links are omitted, Links stays null and no shape is attempted.
                if (o_all == false)
                {
                    var return_links = new List<ISaLinkBase>();
                    if (o_i_l == false)
                    {
                        // Inside link from the origin down to the inner lower point.
                        var link0 = new SaLinkBase();
                        link0.Id = int.Parse(this.InsideLinkId);
                        link0.Codes = SaRtUtils.GetParamValue()(InsideLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                        link0.GeometryId = this.GeometryId;
                        // A link is hidden when IsHidden begins with "Y" or "T", in any case.
                        link0.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                        link0.Exists = OriginExists;
                        link0.P1 = Origin;
                        link0.P0 = pBase0;
                        link0.LinkType = LinkTypeEnum.Normal;
                        return_links.Add(link0);
                    }

                    if (o_l_l == false)
                    {
                        // Lower link joining the inner and outer lower points.
                        var link1 = new SaLinkBase();
                        link1.Id = int.Parse(this.LowerLinkId);
                        link1.Codes = SaRtUtils.GetParamValue()(LowerLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                        link1.GeometryId = this.GeometryId;
                        link1.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                        link1.Exists = OriginExists;
                        link1.P1 = pBase0;
                        link1.P0 = pBase1;
                        link1.LinkType = LinkTypeEnum.Normal;
                        return_links.Add(link1);
                    }

                    if (o_o_l == false)
                    {
                        // Outside link from the outer lower point up to the tie-in point.
                        var link2 = new SaLinkBase();
                        link2.Id = int.Parse(this.OutsideLinkId);
                        link2.Codes = SaRtUtils.GetParamValue()(OutsideLinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
                        link2.GeometryId = GeometryId;
                        link2.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
                        link2.Exists = OriginExists;
                        link2.P1 = pBase1;
                        link2.P0 = this.TieInPt;
                        link2.LinkType = LinkTypeEnum.Normal;
                        return_links.Add(link2);
                    }

                    // The links were added as inside, lower, outside, so reversing gives outside,
                    // lower, inside, the same order as GetMyLinkIds. Links is copied here, so the
                    // upper links added later go only into the shape's list.
                    return_links.Reverse();
                    Links = return_links.ToArray();

                    // A shape is considered only when all three own links were built.
                    if (( ! (o_i_l) ) && ( ! (o_o_l) ) && ( ! (o_l_l) ))
                    {
                        if (OmitShape.ToLower().StartsWith("y") == false)
                        {
                            var CoreShapeLinks = false;
                            // Each comma-separated id is trimmed and looked up. Ids that resolve
                            // to no link are skipped.
                            string[] array = UpperLinkIds.Split(",".ToCharArray());
                            foreach (var element in array)
                            {
                                var tryGetLink = SaRtUtils.GetLink()(element.Trim());
                                if (tryGetLink != null)
                                {
                                    return_links.Add(tryGetLink);
                                    CoreShapeLinks = true;
                                }
                            }

                            // The shape is made only if at least one upper link resolved, so that
                            // it closes against links outside this geometry.
                            if (CoreShapeLinks)
                            {
                                var shape0 = new SaShapeBase();
                                shape0.GeometryId = GeometryId;
                                shape0.Id = int.Parse(this.ShapeId);
                                shape0.Codes = SaRtUtils.GetParamValue()(ShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, SaRtUtils.GetSide()());
                                shape0.SetSaLinks(return_links);
                                Shapes = new SaShapeBase[] { shape0 };
                            }
                            else
                            {
                                Shapes = null;
                            }
                        }
                    }
                }

                ///
                /// Beginning of collapsed geometry options
                /// 
                {
                    bool b_do_collapse = false;
                    // The zero-depth collapse needs the depth to be exactly 0, the outer point's
                    // elevation to equal the tie-in elevation exactly, and the flag. Both points
                    // are then moved onto the origin with their codes cleared.
                    if ((offsetdelta_d == 0) && (pBase1.Elevation == TieInPt.Elevation) && CollapseAndHideOnZeroDepth.ToLowerInvariant().StartsWith("y"))
                    {
                        b_do_collapse = true;
                        var placeOnMe = this.Origin.ToPoint();
                        foreach (var p in Points)
                        {
                            p.FromPoint(placeOnMe);
                            p.Codes = string.Empty;
                            p.IsHidden = true;
                        }
                    }
                    else if ((TieInPt.Offset == this.Origin.Offset) && CollapseAndHideOnZeroWidth.ToLowerInvariant().StartsWith("y"))
                    {
                        b_do_collapse = true;
                        var placeOnMe = this.Origin.ToPoint();
                        foreach (var p in Points)
                        {
                            p.Codes = string.Empty;
                            p.IsHidden = true;
                        }
                        pBase1.FromPoint(pBase0.ToPoint());
                    }

                    // After either collapse, the links are kept but hidden with their codes
                    // cleared, and any shape is dropped.
                    if (b_do_collapse)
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
                ///
                /// End of collapsed geometry options
                ///
            }
            else
            {
                pBase0.Exists = false;
                pBase1.Exists = false;
                TieInPt.Exists = false;
                Links = null;
                Shapes = null;
            }
        }

        // Returns true on every path shown, including when the reference points are missing.
        return true;
    }

    /// <summary>
    /// Allows assembly control of link(s) overkill
    /// </summary>
    /// <returns>
    /// Returns TRUE if GeoSubGrade can auto connect links, FALSE if it can't
    /// or just doesn't want to.
    /// </returns>
    public override bool AllowAddLink() { return false; }
    #endregion

    #region "GetLabelText"

    /// <summary>
    /// The inherited PointId is checked first and delegated to the base class. The inner point
    /// renders as "(id)" plus its resolved codes when any are set. Any other id yields an empty
    /// string.
    /// </summary>
    public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
    {
        string RetVal = string.Empty;

        if (Id == PointId)
        {
            RetVal = base.GetPointLabelText(Id, GetPointCodesMethod);
        }
        else if (Id == this.LowerInsidePointId)
        {
            StringBuilder sb = new StringBuilder();
            sb = sb.Append(@"(" + this.LowerInsidePointId + @")");
            if (this.LowerInsidePointCodes.Trim() != string.Empty)
            {
                string codestring = GsaGeometryHelper.GetParamValueGseLayout(this.LowerInsidePointCodes, GetParentSubassembly(), null, GetPointCodesMethod);
                sb = sb.Append(@" Codes: " + codestring);
            }

            RetVal = sb.ToString();
            sb.Length = 0;
            sb = null;
        }

        return RetVal;
    }

    /// <summary>
    /// Tests the inside, outside and lower link ids in that order, and the first match is rendered
    /// as "[id]" with its codes. An unmatched id returns an empty string.
    /// </summary>
    public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
    {
        string RetVal = string.Empty;

        if (Id == this.InsideLinkId)
        {
            StringBuilder sb = new StringBuilder();
            sb = sb.Append(@"[" + this.InsideLinkId + @"]");
            if (this.InsideLinkCodes.Trim() != string.Empty)
            {
                string codestring = GsaGeometryHelper.GetParamValueGseLayout(this.InsideLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod);
                sb = sb.Append(@" Codes: " + codestring);
            }

            RetVal = sb.ToString();
            sb.Length = 0;
            sb = null;
        }
        else if (Id == this.OutsideLinkId)
        {
            StringBuilder sb = new StringBuilder();
            sb = sb.Append(@"[" + this.OutsideLinkId + @"]");
            if (this.OutsideLinkCodes.Trim() != string.Empty)
            {
                string codestring = GsaGeometryHelper.GetParamValueGseLayout(this.OutsideLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod);
                sb = sb.Append(@" Codes: " + codestring);
            }

            RetVal = sb.ToString();
            sb.Length = 0;
            sb = null;
        }
        else if (Id == this.LowerLinkId)
        {
            StringBuilder sb = new StringBuilder();
            sb = sb.Append(@"[" + this.LowerLinkId + @"]");
            if (this.LowerLinkCodes.Trim() != string.Empty)
            {
                string codestring = GsaGeometryHelper.GetParamValueGseLayout(this.LowerLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod);
                sb = sb.Append(@" Codes: " + codestring);
            }

            RetVal = sb.ToString();
            sb.Length = 0;
            sb = null;
        }

        return RetVal;
    }

    /// <summary>
    /// Renders the shape as "{id}" plus its codes. Any other id returns an empty string.
    /// </summary>
    public override string GetShapeLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
    {
        string RetVal = string.Empty;

        if (Id == this.ShapeId)
        {
            StringBuilder sb = new StringBuilder();
            sb = sb.Append(@"{" + this.ShapeId + @"}");
            if (this.ShapeCodes.Trim() != string.Empty)
            {
                string codestring = GsaGeometryHelper.GetParamValueGseLayout(this.ShapeCodes, GetParentSubassembly(), null, GetPointCodesMethod);
                sb = sb.Append(@" Codes: " + codestring);
            }

            RetVal = sb.ToString();
            sb.Length = 0;
            sb = null;
        }

        return RetVal;
    }

    #endregion

    #region Element Ids

    /// <summary>
    /// Order is inner point, then outer point, matching the seed order in SetMyPointIds.
    /// </summary>
    public override List<string> GetMyPointIds()
    {
        return (new string[] { this.LowerInsidePointId, this.PointId }).ToList();
    }

    /// <summary>
    /// Order is outside, lower, inside, matching SetMyLinkIds and the reversed Links array.
    /// </summary>
    public override List<string> GetMyLinkIds()
    {
        return (new string[] { this.OutsideLinkId, this.LowerLinkId, this.InsideLinkId }).ToList();
    }

    public override List<string> GetMyShapeIds()
    {
        return (new string[] { this.ShapeId }).ToList();
    }

    /// <summary>
    /// After the base call, LowerInsidePointId is shifted only when it parses and is at least
    /// StartAt. With StartAt 3 and Offset 10, id 5 becomes 15 while id 2 stays. Non-numeric ids are
    /// left as they are.
    /// </summary>
    public override void OffsetPointIds(int Offset, int StartAt)
    {
        base.OffsetPointIds(Offset, StartAt);

        int val = int.MinValue;
        if (int.TryParse(this.LowerInsidePointId, out val))
        {
            if (val >= StartAt)
            {
                val += Offset;
                this.LowerInsidePointId = val.ToString();
            }
        }
    }

    /// <summary>
    /// Each of the three link ids is tested and shifted on its own, using the same rule as the
    /// point ids.
    /// </summary>
    public override void OffsetLinkIds(int Offset, int StartAt)
    {
        int val = int.MinValue;
        if (int.TryParse(this.InsideLinkId, out val))
        {
            if (val >= StartAt)
            {
                val += Offset;
                this.InsideLinkId = val.ToString();
            }
        }
        if (int.TryParse(this.OutsideLinkId, out val))
        {
            if (val >= StartAt)
            {
                val += Offset;
                this.OutsideLinkId = val.ToString();
            }
        }
        if (int.TryParse(this.LowerLinkId, out val))
        {
            if (val >= StartAt)
            {
                val += Offset;
                this.LowerLinkId = val.ToString();
            }
        }
    }

    /// <summary>
    /// Shifts ShapeId by Offset when it parses and is at least StartAt.
    /// </summary>
    public override void OffsetShapeIds(int Offset, int StartAt)
    {
        int val = int.MinValue;
        if (int.TryParse(this.ShapeId, out val))
        {
            if (val >= StartAt)
            {
                val += Offset;
                this.ShapeId = val.ToString();
            }
        }
    }

    /// <summary>
    /// Consecutive ids: seed 10 gives inner point 10 and outer point 11.
    /// </summary>
    public override void SetMyPointIds(int seed)
    {
        this.LowerInsidePointId = seed.ToString();
        seed++;
        this.PointId = seed.ToString();
    }

    /// <summary>
    /// Consecutive ids: seed 20 gives outside 20, lower 21 and inside 22.
    /// </summary>
    public override void SetMyLinkIds(int seed)
    {
        this.OutsideLinkId = seed.ToString();
        seed++;
        this.LowerLinkId = seed.ToString();
        seed++;
        this.InsideLinkId = seed.ToString();
    }

    public override void SetMyShapeIds(int seed)
    {
        this.ShapeId = seed.ToString();
    }

    #endregion

    #region UseGetLabelText

    /// <summary>
    /// Tells callers to use the label methods above for point, link and shape labels.
    /// </summary>
    public override bool UseGetLabelText() { return true; }
    #endregion

    #region FindErrors

    /// <summary>
    /// A blank Depth is reported first, followed by any errors from the base class.
    /// </summary>
    public override IEnumerable<string> FindErrors()
    {
        List<string> RetVal = new List<string>();
        IEnumerable<string> mRetVal = base.FindErrors();

        #region "Existing Errors"

        if (this.Depth.Trim() == string.Empty)
        {
            RetVal.Add(Properties.Resources.RequiredDepthNotSpecified);
        }

        #endregion

        if ((mRetVal != null) && (mRetVal.Count() > 0))
        {
            RetVal.AddRange(mRetVal);
        }

        return RetVal;
    }

    #endregion

    #region "IGeomWithRefPoints Members"

    /// <summary>
    /// Reports the two points GetGeometry reads: the origin and the upper outside tie-in point.
    /// </summary>
    IEnumerable<string> IGeomWithRefPoints.GetMyRefPointIds()
    {
        return new[] { this.RefPoint, this.UpperOutsidePointRef };
    }

    #endregion
}
}
