using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Properties;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// Uses two angles from the specified ref points to create an intersection point and two connecting links.
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Angle")]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IntersectAngles)]
    public class IntersectAngles : IntersectBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="IntersectAngles"/> class.
        /// </summary>
        public IntersectAngles()
        {
            // Both angles default to 45 degrees; Angle2 is mirrored in GetGeometry, so the two
            // lines rise toward each other from the two reference points.
            Angle1 = "45";
            Angle2 = "45";
            // A link id of -1 marks the links as not yet numbered; SetMyLinkIds gives them real
            // ids.
            Link1Id = "-1";
            Link2Id = "-1";
            IncludeLinks = "Yes";
            Link1Codes = string.Empty;
            Link2Codes = string.Empty;
        }

        /// <summary>
        /// True to connect the intersection point to the reference points with links.
        /// </summary>
        [Param("IncludeLinks", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public string IncludeLinks { get; set; }
        
        /// <summary>
        /// The codes to apply to the link connecting the intersection point to the first reference point.
        /// </summary>
        [Param("Link1 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Link1Codes { get; set; }

        /// <summary>
        /// The codes to apply to the link connecting the intersection point to the second reference point.
        /// </summary>
        [Param("Link2 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string Link2Codes { get; set; }

        /// <summary>
        /// The Id of the link connecting the intersection point to the first reference point.
        /// </summary>
        [Param("Link1Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string Link1Id { get; set; }

        /// <summary>
        /// The Id of the link connecting the intersection point to the second reference point.
        /// </summary>
        [Param("Link2Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string Link2Id { get; set; }

        /// <summary>
        /// The first angle.
        /// </summary>
        [Param("Angle1", ParamAttribute.ParamTypeEnum.Angle, Category = "Geometry")]
        public string Angle1 { get; set; }

        /// <summary>
        /// The second angle.
        /// </summary>
        [Param("Angle2", ParamAttribute.ParamTypeEnum.Angle, Category = "Geometry")]
        public string Angle2 { get; set; }

        /// <summary>
        /// Gets the link ids managed by this instance.
        /// </summary>
        /// <returns></returns>
        public override List<string> GetMyLinkIds()
        {
            // Link1Id comes first and Link2Id second, matching the order SetMyLinkIds assigns them
            // from the seed.
            return (new[] { Link1Id, Link2Id }).ToList();
        }

        /// <summary>
        /// Sets the link ids.
        /// </summary>
        /// <param name="seed">The seed.</param>
        public override void SetMyLinkIds(int seed)
        {
            // The two links take consecutive ids, for example seed 10 gives 10 and 11, so the
            // caller must reserve two ids per instance.
            Link1Id = seed.ToString();
            Link2Id = (seed + 1).ToString();
        }

        /// <summary>
        /// Offsets the managed ids by the specified value.
        /// </summary>
        /// <param name="Offset">The offset.</param>
        /// <param name="StartAt">The start at.</param>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int v = -1;

            // Only ids that parse as integers and are at or above StartAt are shifted. For
            // example, with StartAt 5 and Offset 3, id 7 becomes 10 and id 4 stays 4. A
            // non-numeric id is left as it is.
            if (int.TryParse(Link1Id, out v) && v >= StartAt)
            {
                v += Offset;
                Link1Id = v.ToString();
            }

            if (int.TryParse(Link2Id, out v) && v >= StartAt)
            {
                v += Offset;
                Link2Id = v.ToString();
            }
        }

        /// <summary>
        /// This tells the infrastructure whether the GetGeometry method of this instance is implemented.
        /// </summary>
        /// <returns><c>true</c> if implemented; otherwise <c>false</c></returns>
        public override bool IsGetGeometryImplemented() { return true; }

        /// <summary>
        /// FixAngles the specified angle.
        /// </summary>
        /// <param name="angle">The angle.</param>
        /// <returns></returns>
        private double FixAngle(double angle)
        {
            // Angles within plus or minus 180 are returned unchanged. Larger ones are moved toward
            // zero in steps of 180, so 400 becomes 220 and then 40, and -200 becomes -20. A step
            // of 180 leaves the tangent unchanged, so the slope is the same.
            if (Math.Abs(angle) > 180.0)
            {
                do
                {
                    if (angle < 0.0)
                        angle += 180.0;
                    else
                        angle -= 180.0;
                }
                while (Math.Abs(angle) > 180.0);
            }

            return angle;
        }

        /// <summary>
        /// This method gets called by the Corridor Modeling Engine when a road design is applied. It tells it what points,
        /// links and shapes this instance is contributing to the subassembly footprint.
        /// </summary>
        /// <param name="Mode">The mode in which the Corridor Modeling Engine is running.</param>
        /// <param name="SaRtUtils">The runtime utils.</param>
        /// <param name="Points">The points collected.</param>
        /// <param name="Links">The links collected.</param>
        /// <param name="Shapes">The shapes collected.</param>
        /// <returns></returns>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double angle = 0.0;

            // If an angle does not parse, its line keeps the configured default slope instead of
            // failing.
            double m1 = Settings.Default.DefaultSlope;
            double m2 = Settings.Default.DefaultSlope;

            bool Pt1Exists = false;
            ISaPointBase pt1 = SaRtUtils.GetRefPoint()(RefPoint, out Pt1Exists);

            bool Pt2Exists = false;
            ISaPointBase pt2 = SaRtUtils.GetRefPoint()(RefPoint2, out Pt2Exists);

            ISaPointBase ipt1 = new SaPointBase();
            Point IntersectPt = new Point();
            var side = SaRtUtils.GetSide()();

            // Layout mode always computes the intersection, even when a reference point is
            // missing. In design mode both reference points must exist.
            if (Mode == SaMode.Layout || Pt1Exists && Pt2Exists)
            {
                bool OK = ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Angle1,
                    GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side),
                    out angle);

                if (OK)
                {
                    angle = FixAngle(angle);
                    // The tangent is unbounded at 90 degrees, so a vertical line is given the
                    // slope 99999 with the sign of the angle.
                    m1 = Math.Abs(angle) == 90.0 ? 99999.0 * angle/Math.Abs(angle) :
                        Math.Tan(angle * Math.PI / 180.0);
                }

                angle = 0.0;

                OK = ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Angle2,
                    GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side),
                    out angle);

                if (OK)
                {
                    angle = FixAngle(angle);
                    m2 = Math.Abs(angle) == 90.0 ? 99999.0 * angle / Math.Abs(angle) :
                        Math.Tan(angle * Math.PI / 180.0);
                }

                // Multiplying by the side mirrors both slopes for left-side construction, because
                // side is negative there.
                m1 = m1 * side;
                m2 = m2 * side;

                // Negating the second slope makes Angle2 measure back toward the first point, so
                // equal angles give a symmetric peak between the points.
                m2 *= -1.0;

                 // If the lines do not meet, for example because they are parallel, the point
                 // falls back to the origin (0,0).
                 if (!GsaGeometryHelper.IntersectLines(pt1.ToPoint(), pt2.ToPoint(), m1, m2, out IntersectPt))
                {
                    IntersectPt = new Point();
                }
            }
            else
            {
                // When a reference point is missing outside layout mode, the point sits on the
                // first reference point. It is marked as not existing below.
                IntersectPt.X = pt1.Offset;
                IntersectPt.Y = pt1.Elevation;
            }

            ipt1.Offset = IntersectPt.X;
            ipt1.Elevation = IntersectPt.Y;
            ipt1.Id = int.Parse(PointId);
            ipt1.GeometryId = GeometryId;
            ipt1.Codes = SaRtUtils.GetParamValue()(PointCodes,
                    GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);

            ipt1.SetGeom(this);
            // The point exists only when both reference points exist, even in layout mode where it
            // was still computed.
            ipt1.Exists = Pt1Exists && Pt2Exists ? true : false;

            Points = new[] { ipt1 }.ToList();

            SaLinkBase link1 = new SaLinkBase();
            link1.Id = int.Parse(Link1Id);
            link1.GeometryId = GeometryId;

            link1.Codes = SaRtUtils.GetParamValue()(Link1Codes,
                    GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);

            link1.P0 = pt1;
            link1.P1 = ipt1;

            SaLinkBase link2 = new SaLinkBase();
            link2.Id = int.Parse(Link2Id);
            link2.GeometryId = GeometryId;
            link2.Codes = SaRtUtils.GetParamValue()(Link2Codes,
                    GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);

            link2.P0 = ipt1;
            link2.P1 = pt2;

            // The links are always emitted so that their ids stay in the collection. They are only
            // flagged as not existing when IncludeLinks is anything other than "Yes" (any case) or
            // when either reference point is missing.
            if (IncludeLinks.ToUpper() != "YES" || Pt1Exists == false || Pt2Exists == false)
            {
                link1.Exists = false;
                link2.Exists = false;
            }

            Links = (new List<SaLinkBase>() { link1, link2 }).ToList();
            Shapes = null;

            return true;
        }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntersectAngles;
        }

        /// <summary>
        /// Gets a value indicating whether this instance wants to supply its own label text.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance uses get label text; otherwise, <c>false</c>.
        /// </value>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Gets the label text for a link. If UseGetLabelText returns true for a given geometry instance and
        /// the user has chosen to show link names then the infrastructure will call this method
        /// to get the label text to apply to each link. If UseGetLabelText returns false for a given geometry then
        /// the infrastructure will dummy up its own text to apply to each link.
        /// </summary>
        /// <param name="Id">The identifier of the link needing label text.</param>
        /// <returns>
        /// The label to apply.
        /// </returns>
        public override string GetLinkLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            var r = string.Empty;
            StringBuilder sb = null;

            // A label is built only for this instance's own link ids; any other id gets an empty
            // string.
            if (Id == Link1Id)
            {
                sb = new StringBuilder();
                sb = sb.Append("[" + Link1Id + "]");

                if (Link1Codes.Trim() != string.Empty)
                {
                    var codes = GetParamValueGseLayout(Link1Codes,
                    GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                r = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == Link2Id)
            {
                sb = new StringBuilder();
                sb = sb.Append("[" + Link2Id + "]");

                if (Link2Codes.Trim() != string.Empty)
                {
                    var codes = GetParamValueGseLayout(Link2Codes,
                    GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                r = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return r;
        }
    }
}
