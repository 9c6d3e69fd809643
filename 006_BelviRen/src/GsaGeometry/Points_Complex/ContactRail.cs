/*
 * Builds a sleeper and rail cross-section from a reference point: seven point objects (two of them
 * sharing PointId), four links forming a closed rectangle, and one shape bounded by those links.
 * Every setting is a string: point, link and shape ids that SetMyPointIds, SetMyLinkIds,
 * SetMyShapeIds and the Offset methods number and renumber; code lists; and distance and slope
 * expressions. GetGeometry resolves the code lists and expressions through the host's parameter
 * lookup each time it runs. GetGeometry parses every id with int.Parse, so each id must hold
 * integer text before it is called. The label methods format the same ids and code lists for
 * display, and the GetMy*Ids methods list the ids in the order the seed methods assign them.
 */
namespace BelviRen.GsaGeometry.Points_Complex
{
    using SybeTraAppUtils.Conversion;
    using BelviRen.Enumerations;
    using BelviRen.GsaGeometry;
    using BelviRen.SaGeometryBase;
    using static BelviRen.GsaGeometry.GsaGeometryHelper;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Windows;

    /// <summary>
    /// Point geometry tagged with the ContactRail type code, the same value GetMyGeometryTypeCode
    /// returns. It adds its own rail and sleeper ids and code lists on top of the base PointId,
    /// PointCodes and RefPoint.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.ContactRail)]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    [GeometrySubcategory("Rail")]
    [GeometrySubcategory("Structural")]
    public class ContactRail : PointGeometryBase
    {
        #region Constructors

        /// <summary>
        /// Sets the code lists to empty and the geometry expressions to numeric text (offset 0.0,
        /// rail height 0.1, sleeper width and depth 0.5, slope 0.0). The id properties are not set
        /// here and stay null until the seed methods or the host fill them; int.Parse throws on
        /// null, so GetGeometry cannot run before then.
        /// </summary>
        public ContactRail()
        {
            this.TopOfRailPointCodes = string.Empty;
            this.BottomOfRailPointCodes = string.Empty;
            this.BottomOfSleeperLinkCodes = string.Empty;
            this.Slope = "0.0";
            this.LeftBottomOfSleeperPointCodes = string.Empty;
            this.PointCodes = string.Empty;
            this.RailHeight = "0.1";
            this.RightBottomOfSleeperPointCodes = string.Empty;
            this.RightTopOfSleeperPointCodes = string.Empty;
            this.SleeperDepth = "0.5";
            this.SleeperShapeCodes = string.Empty;
            this.SleeperWidth = "0.5";
            this.TopOfSleeperLinkCodes = string.Empty;
            this.LeftSideOfSleeperLinkCodes = string.Empty;
            this.RightSideOfSleeperLinkCodes = string.Empty;
            this.RailOffset = "0.0";
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Identity params hold integer ids as text; GetGeometry parses them with int.Parse, and
        /// the Offset methods only shift values that int.TryParse accepts.
        /// </summary>
        [Param("Top Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string TopOfRailPointId { get; set; }

        [Param("Bottom Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string BottomOfRailPointId { get; set; }

        /// <summary>
        /// Code list params are passed through the parameter lookup in GetGeometry and through
        /// GetParamValueGseLayout in the label methods; blank values add no codes to the labels.
        /// </summary>
        [Param("Top Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string TopOfRailPointCodes { get; set; }

        [Param("Bottom Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BottomOfRailPointCodes { get; set; }

        [Param("Right Top Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightTopOfSleeperPointId { get; set; }

        [Param("Right Bottom Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string RightBottomOfSleeperPointId { get; set; }

        [Param("Left Bottom Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string LeftBottomOfSleeperPointId { get; set; }

        [Param("Right Top Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightTopOfSleeperPointCodes { get; set; }

        [Param("Right Bottom Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightBottomOfSleeperPointCodes { get; set; }

        [Param("Left Bottom Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftBottomOfSleeperPointCodes { get; set; }

        /// <summary>
        /// Distance along the sleeper's top direction from the reference point to the
        /// bottom-of-rail point; 0 puts the rail base on the reference point.
        /// </summary>
        [Param("Rail Offset Distance", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string RailOffset { get; set; }

        /// <summary>
        /// GetGeometry takes the absolute value, so the top-of-rail point is always placed on the
        /// upward side of the rail base.
        /// </summary>
        [Param("Rail Height", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string RailHeight { get; set; }

        /// <summary>
        /// Signed length of the top-of-sleeper link; unlike height and depth it keeps its sign, so
        /// a negative value runs the sleeper back across the reference point.
        /// </summary>
        [Param("Sleeper Width", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string SleeperWidth { get; set; }

        /// <summary>
        /// GetGeometry takes the absolute value, so the sleeper bottom is always offset downward
        /// from the top.
        /// </summary>
        [Param("Sleeper Depth", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
        public string SleeperDepth { get; set; }

        /// <summary>
        /// Rise per unit run, measured away from the reference point on either side; text that does
        /// not parse gives a flat sleeper.
        /// </summary>
        [Param("Slope", ParamAttribute.ParamTypeEnum.Slope, Category = "Geometry")]
        public string Slope { get; set; }

        /// <summary>
        /// Link ids are numbered by SetMyLinkIds in the order top, right side, bottom, left side.
        /// </summary>
        [Param("Bottom of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string BottomOfSleeperLinkId { get; set; }

        [Param("Top of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string TopOfSleeperLinkId { get; set; }

        [Param("Right Side of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string RightSideOfSleeperLinkId { get; set; }

        [Param("Left Side of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LeftSideOfSleeperLinkId { get; set; }

        [Param("Top of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string TopOfSleeperLinkCodes { get; set; }

        [Param("Bottom of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string BottomOfSleeperLinkCodes { get; set; }

        [Param("Left Side of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string LeftSideOfSleeperLinkCodes { get; set; }

        [Param("Right Side of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string RightSideOfSleeperLinkCodes { get; set; }

        /// <summary>
        /// Only shape id this geometry owns; renumbered by SetMyShapeIds and OffsetShapeIds.
        /// </summary>
        [Param("Sleeper Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
        public string SleeperShapeId { get; set; }

        [Param("Sleeper Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
        public string SleeperShapeCodes { get; set; }

        #endregion

        #region Public Overrides

        /// <summary>
        /// the default GetCasd... methods use the labels of the params, but I want to use different display names
        /// other param Name attributes may be different as well.
        /// </summary>
        /// <param name="propertyName"></param>
        /// <param name="NewDisplayName">if returning true, provide this string for the displayname of this property</param>
        /// <returns></returns>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            // Only the inherited PointId and PointCodes get new display names; every other
            // property keeps its attribute label.
            NewDisplayName = string.Empty;
            if (propertyName == "PointId")
            {
                NewDisplayName = "Left Bottom Of Sleeper Point Id";
            }
            else if (propertyName == "PointCodes")
            {
                NewDisplayName = "Left Top Of Sleeper Point Codes";
            }
            // True exactly when one of the two names matched, since a miss leaves the name empty.
            return NewDisplayName != string.Empty;
        }

        public override bool ExcludeOutputParams()
        {
            return true;
        }

        /// <summary>
        /// Links are fixed by this geometry, so the host is told no extra links may be added.
        /// </summary>
        public override bool AllowAddLink()
        {
            return false;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ContactRail;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Resolves every parameter and lays out the points, links and shape relative to the
        /// reference point. If the reference point is missing, it returns seven points parked on
        /// it, an empty link list and a null shape list. It returns true on every path, and throws
        /// if any id text is not an integer.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            #region Get Required Params and Run Setup Math

            // Set by the reference point lookup and copied into each point's and link's Exists
            // flag.
            bool refPtExists = false;

            // get data from the host application
            ISaPointBase rp = SaRtUtils.GetRefPoint()(RefPoint, out refPtExists);
            // The sign of Side mirrors the cross-section: with 1 the sleeper extends toward +X
            // from the reference point, with -1 toward -X.
            double Side = SaRtUtils.GetSide()();

            // create a list to hold the points
            List<ISaPointBase> _Points = new List<ISaPointBase>();
            List<ISaLinkBase> _Links = new List<ISaLinkBase>();
            // Left null unless the reference point exists, so callers receive null shapes rather
            // than an empty list in that case.
            List<ISaShapeBase> _Shapes = null;

            // Convert point Ids to integers (forward map).
            int _pointIdInt = int.Parse(PointId);
            int _bottomOfRailPointIdInt = int.Parse(BottomOfRailPointId);
            int _leftBottomOfSleeperPointIdInt = int.Parse(LeftBottomOfSleeperPointId);
            int _topOfRailPointIdInt = int.Parse(TopOfRailPointId);
            // PointId is parsed a second time, so p5 carries the same id as p1; p1 stays on the
            // reference point while p5 is the sleeper's top corner there.
            int _point3IdInt = int.Parse(PointId);
            int _rightBottomOfSleeperPointIdInt = int.Parse(RightBottomOfSleeperPointId);
            int _rightTopOfSleeperPointIdInt = int.Parse(RightTopOfSleeperPointId);

            // Convert link Ids to integers (forward map).
            int _link1IdInt = int.Parse(BottomOfSleeperLinkId);
            int _link2IdInt = int.Parse(LeftSideOfSleeperLinkId);
            int _link3IdInt = int.Parse(RightSideOfSleeperLinkId);
            int _link4IdInt = int.Parse(TopOfSleeperLinkId);

            // Convert shape ID to integer (forward map).
            int _shape2IdInt = int.Parse(SleeperShapeId);

            // Convert Reference Point Id to integers (forward map).
            int _refPointIdInt = int.Parse(RefPoint);

            #region Point Creation

            // The list order is p1 to p7, and callers receive the points in that order.
            SaPointBase p1 = new SaPointBase
            {
                Id = _pointIdInt
            };
            _Points.Add(p1);

            SaPointBase p2 = new SaPointBase
            {
                Id = _bottomOfRailPointIdInt
            };
            _Points.Add(p2);

            SaPointBase p3 = new SaPointBase
            {
                Id = _topOfRailPointIdInt
            };
            _Points.Add(p3);

            SaPointBase p4 = new SaPointBase
            {
                Id = _leftBottomOfSleeperPointIdInt
            };
            _Points.Add(p4);

            SaPointBase p5 = new SaPointBase
            {
                Id = _point3IdInt
            };
            _Points.Add(p5);

            SaPointBase p6 = new SaPointBase
            {
                Id = _rightBottomOfSleeperPointIdInt
            };
            _Points.Add(p6);

            SaPointBase p7 = new SaPointBase
            {
                Id = _rightTopOfSleeperPointIdInt
            };
            _Points.Add(p7);

            #endregion

            // loop through each to set the name and properties
            foreach (SaPointBase pt in _Points)
            {
                // Every point starts on the reference point with Exists copied from the lookup;
                // when the reference point is missing, this is the final state of each point.
                pt.GeometryId = this.GeometryId;
                pt.SetGeom(this);
                pt.Exists = refPtExists;
                pt.FromPoint(rp.ToPoint());
            }

            #endregion

            // All code, distance and slope lookups and all link and shape creation happen only
            // when the reference point exists, so the else branch returns an empty link list.
            if (refPtExists)
            {
                #region Point Math

                // get point codes
                string p1Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string p2Codes = SaRtUtils.GetParamValue()(BottomOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string p4Codes = SaRtUtils.GetParamValue()(LeftBottomOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string p3Codes = SaRtUtils.GetParamValue()(TopOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string p5Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string p6Codes = SaRtUtils.GetParamValue()(RightBottomOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string p7Codes = SaRtUtils.GetParamValue()(RightTopOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string l1Codes = SaRtUtils.GetParamValue()(BottomOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string l2Codes = SaRtUtils.GetParamValue()(LeftSideOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string l3Codes = SaRtUtils.GetParamValue()(RightSideOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string l4Codes = SaRtUtils.GetParamValue()(TopOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);
                string s1Codes = SaRtUtils.GetParamValue()(SleeperShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side);

                // PointCodes was resolved twice above, so p1 and p5 receive the same codes.
                p1.Codes = p1Codes;
                p2.Codes = p2Codes;
                p4.Codes = p4Codes;
                p3.Codes = p3Codes;
                p5.Codes = p5Codes;
                p6.Codes = p6Codes;
                p7.Codes = p7Codes;

                // get parameter values
                double railOffsetVal = 0.0;
                // Each expression is resolved through the host with the reference point id and
                // side, then parsed; the parse results for offset, height, depth and width are not
                // checked.
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.RailOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side), out railOffsetVal);
                double railHeightVal = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.RailHeight, this.GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side), out railHeightVal);
                // Taking absolute values keeps the rail rising above and the sleeper hanging below
                // regardless of the sign entered.
                railHeightVal = Math.Abs(railHeightVal);
                double sleeperDepthVal = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.SleeperDepth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side), out sleeperDepthVal);
                sleeperDepthVal = Math.Abs(sleeperDepthVal);
                double sleeperWidthVal = 0.0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.SleeperWidth, this.GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side), out sleeperWidthVal);
                // NaN marks that the slope did not parse; the check below turns that case into a
                // flat 0.
                double fbDy = double.NaN;
                double tempSlope = 0.0;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Slope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), _refPointIdInt, Side), out tempSlope))
                {
                    // Multiplying by Side makes the slope rise outward on both sides: with slope
                    // 0.02 and Side -1, fbDy is -0.02 and the direction below becomes (-1, 0.02).
                    fbDy = Side * tempSlope;
                }
                if (double.IsNaN(fbDy))
                {
                    fbDy = 0.0;
                }

                // link creation
                SaLinkBase l1 = new SaLinkBase
                {
                    Id = _link4IdInt,
                    Codes = l4Codes,
                    GeometryId = this.GeometryId,
                    P0 = p5,
                    P1 = p7,
                    Exists = refPtExists
                };
                // The four links chain p5 to p7 (top), p7 to p6 (right side), p6 to p4 (bottom),
                // and p4 to p5 (left side), closing the rectangle that the shape uses. Each link
                // takes the id and codes named for its side, not the ones numbered like its
                // variable.
                _Links.Add(l1);

                SaLinkBase l2 = new SaLinkBase
                {
                    Id = _link3IdInt,
                    Codes = l3Codes,
                    GeometryId = this.GeometryId,
                    P0 = p7,
                    P1 = p6,
                    Exists = refPtExists
                };

                _Links.Add(l2);

                SaLinkBase l3 = new SaLinkBase
                {
                    Id = _link1IdInt,
                    Codes = l1Codes,
                    GeometryId = this.GeometryId,
                    P0 = p6,
                    P1 = p4,
                    Exists = refPtExists
                };

                _Links.Add(l3);

                SaLinkBase l4 = new SaLinkBase
                {
                    Id = _link2IdInt,
                    Codes = l2Codes,
                    GeometryId = this.GeometryId,
                    P0 = p4,
                    P1 = p5,
                    Exists = refPtExists
                };
                _Links.Add(l4);

                // creates proper calculations
                double dZ = rp.Elevation;

                // Unit direction along the sleeper top; with Side 1 and slope 0.02 this is (1,
                // 0.02) scaled to length 1, about (0.9998, 0.0200).
                Vector temp = new Vector(Side, Side * fbDy);
                temp.Normalize();
                // Rotating temp a quarter turn and multiplying by Side keeps its Y component
                // positive on both sides: Side 1 with slope 0 gives (0, 1), and Side -1 gives -1 *
                // (0, -1) = (0, 1).
                Vector updir = Side * new Vector(-temp.Y, temp.X);
                updir.Normalize();
                // belowVec must be taken while updir is still unit length; moving this after the
                // scaling would make the sleeper depth also scale with the rail height.
                Vector belowVec = -sleeperDepthVal * updir;
                updir *= railHeightVal;

                // With defaults on Side 1 and the reference point at (0, 0): p5 (0, 0), p7 (0.5,
                // 0), p6 (0.5, -0.5), p4 (0, -0.5), p2 (0, 0) and p3 (0, 0.1). p1 keeps its
                // position on the reference point from the loop above.
                p5.FromPoint(rp.ToPoint());
                p7.FromPoint(p5.ToPoint() + (sleeperWidthVal * temp));
                p6.FromPoint(p7.ToPoint() + belowVec);
                p4.FromPoint(p5.ToPoint() + belowVec);
                // The rail base is measured from p5 along the sleeper top, and the rail top is
                // measured from the rail base along the perpendicular, so the rail tilts with the
                // slope.
                p2.FromPoint(p5.ToPoint() + (railOffsetVal * temp));
                p3.FromPoint(p2.ToPoint() + updir);

                #endregion

                #region Shape Math
                // The shape gets its id and resolved codes but no position of its own; its outline
                // comes from the links attached below.
                SaShapeBase s1 = new SaShapeBase
                {
                    Id = _shape2IdInt,
                    Codes = s1Codes,
                    GeometryId = this.GeometryId
                };
                // The links are passed in ring order top, right, bottom, left, which walks the
                // rectangle once.
                s1.SetSaLinks(new List<ISaLinkBase>(new ISaLinkBase[] { l1, l2, l3, l4 }));

                // initialize
                _Shapes = new List<ISaShapeBase>();
                _Shapes.Add(s1);
                #endregion
            }
            else
            {
                // override calculated points with methods
                foreach (SaPointBase pt in _Points)
                {
                    // Places every point back on the reference point, the same position the setup
                    // loop already gave them.
                    pt.FromPoint(rp.ToPoint());
                }
            }

            // return values
            Points = _Points;
            // Links is an empty list here when the reference point was missing, while Shapes is
            // null in that case.
            Links = _Links;
            Shapes = _Shapes;
            return true;
        }

        /// <summary>
        /// Adds no checks of its own and only copies the base errors; a null result from the base
        /// gives an empty list.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<string> rv = new List<string>();
            IEnumerable<string> b = base.FindErrors();
            if ((b != null) && (b.Count() > 0))
            {
                rv.AddRange(b);
            }
            return rv;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Returns "[id]" for a matching link, followed by " Codes: " and the codes as resolved for
        /// layout when the code list is not blank. The ids are compared in the order bottom, top,
        /// right, left, so the first match wins if two ids are equal, and an unknown id gives an
        /// empty string.
        /// </summary>
        public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string rv = string.Empty;
            if (Id == this.BottomOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + this.BottomOfSleeperLinkId + "]");
                if (this.BottomOfSleeperLinkCodes.Trim() != string.Empty)
                {
                    // Resolved with no point and a side of 1.0, so labels show the codes as laid
                    // out rather than as they resolve at run time.
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.BottomOfSleeperLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.TopOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + this.TopOfSleeperLinkId + "]");
                if (this.TopOfSleeperLinkCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.TopOfSleeperLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.RightSideOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + this.RightSideOfSleeperLinkId + "]");
                if (this.RightSideOfSleeperLinkCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.RightSideOfSleeperLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LeftSideOfSleeperLinkId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("[" + this.LeftSideOfSleeperLinkId + "]");
                if (this.LeftSideOfSleeperLinkCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.LeftSideOfSleeperLinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return rv;
        }

        /// <summary>
        /// Point labels use "(id)" in place of the link brackets and follow the same blank-codes
        /// rule. Ids are checked in the order bottom of rail, top of rail, left bottom, PointId,
        /// right bottom, right top; the first match wins and an unmatched id gives an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string rv = string.Empty;
            if (Id == this.BottomOfRailPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + this.BottomOfRailPointId + ")");
                if (this.BottomOfRailPointCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.BottomOfRailPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.TopOfRailPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + this.TopOfRailPointId + ")");
                if (this.TopOfRailPointCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.TopOfRailPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.LeftBottomOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + this.LeftBottomOfSleeperPointId + ")");
                if (this.LeftBottomOfSleeperPointCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.LeftBottomOfSleeperPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.PointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + this.PointId + ")");
                if (this.PointCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.PointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.RightBottomOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + this.RightBottomOfSleeperPointId + ")");
                if (this.RightBottomOfSleeperPointCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.RightBottomOfSleeperPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.RightTopOfSleeperPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + this.RightTopOfSleeperPointId + ")");
                if (this.RightTopOfSleeperPointCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.RightTopOfSleeperPointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return rv;
        }

        /// <summary>
        /// Lists the six distinct point ids in the order SetMyPointIds assigns them; PointId
        /// appears once even though GetGeometry builds two points with it.
        /// </summary>
        public override List<string> GetMyPointIds()
        {
            return (new string[] { this.PointId, this.LeftBottomOfSleeperPointId, this.RightTopOfSleeperPointId, this.RightBottomOfSleeperPointId, this.TopOfRailPointId, this.BottomOfRailPointId }).ToList();
        }

        /// <summary>
        /// Same order as SetMyLinkIds: top, right side, bottom, left side.
        /// </summary>
        public override List<string> GetMyLinkIds()
        {
            return (new string[] { this.TopOfSleeperLinkId, this.RightSideOfSleeperLinkId, this.BottomOfSleeperLinkId, this.LeftSideOfSleeperLinkId }).ToList();
        }

        /// <summary>
        /// Adds Offset only to a shape id that parses as an integer and is at least StartAt; with
        /// StartAt 5 and Offset 3, id 7 becomes 10 and id 4 is left as it is.
        /// </summary>
        public override void OffsetShapeIds(int Offset, int StartAt)
        {
            int test = -1;
            if (int.TryParse(this.SleeperShapeId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.SleeperShapeId = test.ToString();
                }
            }
        }

        public override List<string> GetMyShapeIds()
        {
            return (new string[] { this.SleeperShapeId }).ToList();
        }

        /// <summary>
        /// The single shape takes the seed itself; nothing else is numbered from it.
        /// </summary>
        public override void SetMyShapeIds(int seed)
        {
            this.SleeperShapeId = seed.ToString();
        }

        public override string GetShapeLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string rv = string.Empty;
            if (Id == this.SleeperShapeId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("{" + this.SleeperShapeId + "}");
                if (this.SleeperShapeCodes.Trim() != string.Empty)
                {
                    string tempCodes = GsaGeometryHelper.GetParamValueGseLayout(this.SleeperShapeCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + tempCodes);
                }
                rv = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return rv;
        }

        /// <summary>
        /// Set the assigned ids in the corresponding geometry objects based on a seed Id
        /// for the correct label plugin to find - assign this geometry objects ids
        /// using a seed integer which is the starting id to number sequentially - excludes RefPoint and links
        /// </summary>
        /// <param name="seed"></param>
        public override void SetMyPointIds(int seed)
        {
            // Numbers the six point ids consecutively from the seed: with seed 10, PointId is 10,
            // LeftBottom 11, RightTop 12, RightBottom 13, TopOfRail 14 and BottomOfRail 15.
            this.PointId = seed.ToString();
            ++seed;
            this.LeftBottomOfSleeperPointId = seed.ToString();
            ++seed;
            this.RightTopOfSleeperPointId = seed.ToString();
            ++seed;
            this.RightBottomOfSleeperPointId = seed.ToString();
            ++seed;
            this.TopOfRailPointId = seed.ToString();
            ++seed;
            this.BottomOfRailPointId = seed.ToString();
        }

        public override void SetMyLinkIds(int seed)
        {
            // With seed 20 the links become top 20, right side 21, bottom 22 and left side 23.
            this.TopOfSleeperLinkId = seed.ToString();
            ++seed;
            this.RightSideOfSleeperLinkId = seed.ToString();
            ++seed;
            this.BottomOfSleeperLinkId = seed.ToString();
            ++seed;
            this.LeftSideOfSleeperLinkId = seed.ToString();
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            // The base call runs first; the five ids below are then shifted here under the same
            // StartAt rule.
            base.OffsetPointIds(Offset, StartAt);
            int test = -1;
            // Each id is shifted only if it parses and is at least StartAt: with StartAt 12 and
            // Offset 5, ids 12 to 15 become 17 to 20 while 11 is left as it is; text that does not
            // parse is never changed.
            if (int.TryParse(this.TopOfRailPointId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.TopOfRailPointId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.BottomOfRailPointId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.BottomOfRailPointId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.RightTopOfSleeperPointId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.RightTopOfSleeperPointId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.RightBottomOfSleeperPointId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.RightBottomOfSleeperPointId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.LeftBottomOfSleeperPointId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.LeftBottomOfSleeperPointId = test.ToString();
                }
            }
        }

        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            // Link ids follow the same parse and StartAt test as the point ids; this override does
            // not call the base method.
            int test = -1;
            if (int.TryParse(this.TopOfSleeperLinkId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.TopOfSleeperLinkId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.RightSideOfSleeperLinkId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.RightSideOfSleeperLinkId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.BottomOfSleeperLinkId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.BottomOfSleeperLinkId = test.ToString();
                }
            }
            test = -1;
            if (int.TryParse(this.LeftSideOfSleeperLinkId, out test))
            {
                if (test >= StartAt)
                {
                    test = test + Offset;
                    this.LeftSideOfSleeperLinkId = test.ToString();
                }
            }
        }
        #endregion
    }
}
