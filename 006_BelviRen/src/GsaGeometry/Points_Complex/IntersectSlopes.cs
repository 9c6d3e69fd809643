/*
 * Finds the point where two lines cross, each given by a base reference point and a slope, and
 * builds two links that run from the first base point to that point and on to the second. Slopes
 * are evaluated as parameters, fall back to the default slope setting when they do not parse, are
 * scaled by the side factor, and the second is negated when FlipSlope2 starts with "y". The point
 * and both links are always returned; the point exists only when both references resolve, and the
 * links are also hidden unless IncludeLinks is "Yes". The class also manages its two link ids and
 * builds their label text.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.Properties;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using Point = System.Windows.Point;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// Computes the intersect of 2 lines, each defined by a base point and slope.
    /// The 2 links from the base points to the intersect are optionally returned.
    /// </summary>
    [MinimumFeatureSet(global::BelviRen.Enumerations.FeatureSetEnum.BasicEdition), GeometrySubcategory("Slope"), GeometryTypeCode(global::BelviRen.Enumerations.GeometryTypeCodeEnum.IntersectSlopes), global::System.Serializable()]
    public class IntersectSlopes : IntersectSlopesBase
    {
        public IntersectSlopes()
            : base()
        {
            Link1Codes = string.Empty;
            Link2Codes = string.Empty;
            // "-1" marks link ids not yet assigned; SetMyLinkIds replaces both.
            Link1Id = "-1";
            Link2Id = "-1";
            IncludeLinks = "Yes";
            FlipSlope2 = "Yes";

        }

        [Param("Include Links", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]		
        public string IncludeLinks { get; set; }

        [Param("Flip Slope 2", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string FlipSlope2 { get; set; }

        // Codes
        [Param("Link1 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Link1Codes { get; set; }

        [Param("Link2 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Link2Codes { get; set; }

        // Identity
        [Param("Link1 Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]		
        public string Link1Id { get; set; }

        [Param("Link2 Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string Link2Id { get; set; }

        #region ISaLinkGeometry Members

        public override List<string> GetMyLinkIds()
        {
            // Ids are returned in the order Link1, then Link2.
            return new[] { Link1Id, Link2Id}.ToList();
        }

        public override void SetMyLinkIds(int seed)
        {
            // The two links take consecutive ids; a seed of 10 gives 10 and 11.
            Link1Id = seed.ToString();
            Link2Id = (seed + 1).ToString();
        }

        /// <summary>
        /// Only ids at or above StartAt are shifted; with Offset 5 and StartAt 20, an id of "18"
        /// stays and "20" becomes "25". Ids that do not parse as integers are left as they are.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int toOffset = -1;
            if (int.TryParse(Link1Id, out toOffset))
            {
                if (toOffset >= StartAt)
                {
                    toOffset += Offset;
                    Link1Id = toOffset.ToString();

                }
            }

            if (int.TryParse(Link2Id, out toOffset))
            {
                if (toOffset >= StartAt)
                {
                    toOffset += Offset;
                    Link2Id = toOffset.ToString();
                }
            }
        }

        #endregion

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntersectSlopes;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(Enumerations.SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<SaGeometryBase.ISaPointBase> Points,
                                         out IEnumerable<SaGeometryBase.ISaLinkBase> Links, out IEnumerable<SaGeometryBase.ISaShapeBase> Shapes)
        {
            double slope = 0;
            // Both slopes start at the configured default and keep it when their expression does
            // not parse as a number.
            double slope1Value = Settings.Default.DefaultSlope;
            double slope2Value = Settings.Default.DefaultSlope;

            bool bValid1 = false;
            bool bValid2 = false;

            SaGeometryBase.ISaPointBase Pb1 = SaRtUtils.GetRefPoint()(RefPoint, out bValid1);
            SaGeometryBase.ISaPointBase Pb2 = SaRtUtils.GetRefPoint()(RefPoint2, out bValid2);

            SaGeometryBase.ISaPointBase P = new SaGeometryBase.SaPointBase();

            Point PInt = new Point();
            double side = SaRtUtils.GetSide()();

            if (Mode == Enumerations.SaMode.AutoDesign || (bValid1 && bValid2))
            {
                // Both slope expressions are evaluated with the first reference point's id, and
                // RefPoint must parse as an integer or int.Parse throws.
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope1, this.GetParentSubassembly(),
                                                                                       SaRtUtils.GetPoint(),
                                                                                       int.Parse(RefPoint), side), out slope))
                {
                    slope1Value = slope;
                }

                // Resets the shared parse target before the second slope is read.
                slope = 0;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope2, this.GetParentSubassembly(), SaRtUtils.GetPoint(),
                                                                             int.Parse(RefPoint), side), out slope))
                {
                    slope2Value = slope;
                }

                // Scaling by side mirrors both slopes; with side -1, a slope of 0.02 becomes
                // -0.02.
                slope1Value = slope1Value * side;
                slope2Value = slope2Value * side;

                // Any value starting with "y" or "Y" negates the second slope after the side
                // scaling; 0.02 on both with side 1 gives 0.02 and -0.02.
                if (FlipSlope2.ToLower().StartsWith("y"))
                {
                    slope2Value = slope2Value * -1;    
                }

                // When the helper reports no intersection, the point falls back to (0,0).
                if (!GsaGeometryHelper.IntersectLines(Pb1.ToPoint(), Pb2.ToPoint(), slope1Value, slope2Value, out PInt))
                    PInt = new Point();
            }
            else
            {
                // Outside AutoDesign mode with a reference unresolved, the point sits on the first
                // base point.
                PInt.X = Pb1.Offset;
                PInt.Y = Pb1.Elevation;
            }

            P.Offset = PInt.X;
            P.Elevation = PInt.Y;
            P.Id = int.Parse(PointId);
            P.GeometryId = this.GeometryId;
            P.Codes = SaRtUtils.GetParamValue()(PointCodes, this.GetParentSubassembly(),
                                                         SaRtUtils.GetPoint(), int.Parse(RefPoint), side);

            P.SetGeom(this);

            // Existence depends only on both references resolving, even in AutoDesign mode where
            // the point was computed anyway.
            P.Exists = (bValid1 && bValid2);

            Points = new[] { P };

            // Link1 runs from the first base point to the intersection and Link2 from there to the
            // second base point, so together they form one path Pb1 to P to Pb2.
            SaGeometryBase.SaLinkBase Link1 = new SaGeometryBase.SaLinkBase();
            Link1.Id = int.Parse(Link1Id);
            Link1.GeometryId = GeometryId;
            Link1.Codes = SaRtUtils.GetParamValue()(Link1Codes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            Link1.P0 = Pb1;
            Link1.P1 = P;



            SaGeometryBase.SaLinkBase Link2 = new SaGeometryBase.SaLinkBase();
            Link2.Id = int.Parse(Link2Id);
            Link2.GeometryId = GeometryId;
            Link2.Codes = SaRtUtils.GetParamValue()(Link2Codes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
            Link2.P0 = P;
            Link2.P1 = Pb2;



            // Here only the full word matches, in any case, so "Y" hides the links, whereas
            // FlipSlope2 accepts anything starting with "y".
            if (IncludeLinks.ToUpper() != "YES" || !bValid1 || !bValid2)
            {
                Link1.Exists = false;
                Link2.Exists = false;
            }

            Links = new[] { Link1, Link2 };

            Shapes = null;
            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Builds "[id]" for whichever of the two links matches Id, followed by " Codes: " and the
        /// evaluated codes when that link has any; an id of "7" with no codes gives "[7]". An id
        /// matching neither link gives an empty string, and Link1 is checked first if both ids are
        /// equal.
        /// </summary>
        public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            string retVal = string.Empty;
            StringBuilder strB = null;

            if (Id == Link1Id)
            {
                strB = new StringBuilder();
                strB = strB.Append("[" + Link1Id + "]");

                if (Link1Codes.Trim() != string.Empty)
                {
                    string Codes = GsaGeometryHelper.GetParamValueGseLayout(Link1Codes, this.GetParentSubassembly(), null,
                                                                              GetPointCodesMethod, 1);
                    strB = strB.Append(" Codes: " + Codes);
                }

                retVal = strB.ToString();
                strB.Length = 0;
                strB = null;
            }

            else if (Id == Link2Id)
            {
                strB = new StringBuilder();

                strB = strB.Append("[" + Link2Id + "]");

                if (Link2Codes.Trim() != string.Empty)
                {
                    string Codes = GsaGeometryHelper.GetParamValueGseLayout(Link2Codes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1);
                    strB = strB.Append(" Codes: " + Codes);
                }

                retVal = strB.ToString();
                strB.Length = 0;
                strB = null;
            }

            return retVal;
        }
    }
}
