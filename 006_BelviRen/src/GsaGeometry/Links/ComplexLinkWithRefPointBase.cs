/*
 * Builds the geometry for a single link between a start point and an end point, placed relative to
 * a reference point. GetGeometry resolves the origin, creates the two endpoint records and the
 * link, and bends the link through the path from GetLinkPoints when the link exists. When it does
 * not exist, every point is collapsed onto the origin. The same string ids drive the label text,
 * the id lists, and the renumbering methods, so each id must stay a parseable integer.
 */
namespace BelviRen.GsaGeometry.Links
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Windows;
    using SybeTraAppUtils.Attributes;
    using SybeTraAppUtils.Conversion;
    using BelviRen.EditRows;
    using BelviRen.Enumerations;
    using BelviRen.SaGeometryBase;

    [Serializable]
    [GeometrySubcategory("Complex")]
    public abstract class ComplexLinkWithRefPointBase : GsaGeometryBase, IGeomWithRefPt, IGeomWithRefPoints
    {
        /// <summary>
        /// When a subclass sets this, GetGeometry uses it as the origin and skips the RefPoint
        /// lookup. Existence then comes only from OriginExistsOverride, with null read as false.
        /// </summary>
        protected ISaPointBase OriginOverride = null;
        protected bool? OriginExistsOverride = null;

        /// <summary>
        /// Ids start as "-1" and must be set to numeric strings before GetGeometry runs, because it
        /// parses them with int.Parse, which throws on anything that is not an integer.
        /// </summary>
        public ComplexLinkWithRefPointBase() : base()
        {
            StartPointCodes = string.Empty;
            StartPointId = "-1";
            EndPointCodes = string.Empty;
            EndPointId = "-1";
            LinkCodes = string.Empty;
            LinkId = "-1";
            RefPoint = "-1";
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        #region Parameters

        [Param("Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string RefPoint { get; set; }

        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string StartPointId { get; set; }

        [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string StartPointCodes { get; set; }

        [Param("End Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string EndPointId { get; set; }

        [Param("End Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string EndPointCodes { get; set; }

        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        #endregion // Parameters

        /// <summary>
        /// The default returns no points, so the link stays straight. An override returns the path
        /// from first to last, and fewer than two points are ignored.
        /// </summary>
        protected virtual IEnumerable<System.Windows.Point> GetLinkPoints()
        {
            return new System.Windows.Point[] { };
        }

        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            // If OriginOverride is set, the lookup on the next line never runs, so this override
            // value (or false) is the final existence flag. Otherwise the out argument replaces
            // it.
            var bExists = OriginExistsOverride ?? false;
            var originpt = OriginOverride ?? SaRtUtils.GetRefPoint().Invoke(RefPoint, out bExists);
            var points = new List<ISaPointBase>();
            var links = new List<ISaLinkBase>();

            var startPoint = new SaPointBase();
            startPoint.Id = int.Parse(StartPointId);
            points.Add(startPoint);

            var endPoint = new SaPointBase();
            endPoint.Id = int.Parse(EndPointId);
            points.Add(endPoint);

            var link = new SaLinkBase();
            link.P0 = startPoint;
            link.P1 = endPoint;
            link.Id = int.Parse(LinkId);
            // Link codes are evaluated in the context of the parent subassembly and the reference
            // point, whose id is parsed to an int here.
            link.Codes = SaRtUtils.GetParamValue().Invoke(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide().Invoke());
            link.Exists = bExists;
            link.GeometryId = GeometryId;
            links.Add(link);
            // Only an existing link takes its path. Otherwise the loop below moves every point to
            // the origin.
            if (bExists)
            {
                var linkpts = GetLinkPoints();
                var cnt = linkpts.Count();
                // The first path point becomes the start and the last becomes the end, and the
                // points between become deferred construction midpoints with id -1. For example, a
                // 4-point path yields midpoints from indices 1 and 2. With fewer than 2 points,
                // this method does not move the endpoints.
                if (cnt >= 2)
                {
                    var midPoints = new List<SaPointBase>();
                    startPoint.FromPoint(linkpts.First());
                    for (var i = 1; i < cnt - 1; i++)
                    {
                        var newpt = new SaPointBase();
                        newpt.Id = -1;
                        newpt.IsLinkMidpoint = true;
                        newpt.PointType = PointTypeEnum.ConstructionPoint;
                        newpt.FromPoint(linkpts.ElementAt(i));
                        newpt.IsDeferred = true;
                        points.Add(newpt);
                        midPoints.Add(newpt);
                    }
                    endPoint.FromPoint(linkpts.Last());


                    link.AddMidpoints(midPoints);
                }
            }

            // Every point, including the midpoints, is tagged with this geometry and shares the
            // link's existence flag.
            foreach (SaPointBase item in points)
            {
                item.GeometryId = GeometryId;
                item.SetGeom(this);
                item.Exists = bExists;
                if (!bExists)
                {
                    item.FromPoint(originpt.ToPoint());
                }
            }

            Points = points;
            Links = links;
            Shapes = null;

            return true;
        }

        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Returns "[id]", plus " Codes: ..." when link codes are non-blank, only for an exact
        /// match on LinkId. Any other id gets an empty string.
        /// </summary>
        public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var retVal = string.Empty;
            if (Id == LinkId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("[" + LinkId + "]");
                if (LinkCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(LinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return retVal;
        }

        /// <summary>
        /// Start is tested first, so if both ids are equal, the start point's label wins. An
        /// unknown id returns an empty string.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            var retVal = string.Empty;
            if (Id == StartPointId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + StartPointId + ")");
                if (StartPointCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(StartPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == EndPointId)
            {
                var sb = new StringBuilder();
                sb = sb.Append("(" + EndPointId + ")");
                if (EndPointCodes.Trim() != string.Empty)
                {
                    var codes = GsaGeometryHelper.GetParamValueGseLayout(EndPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
                    sb = sb.Append(" Codes: " + codes);
                }

                retVal = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return retVal;
        }

        #region IGeomWithRefPt Members

        public override List<string> GetMyPointIds()
        {
            return new List<string> { StartPointId, EndPointId };
        }

        public override List<string> GetMyLinkIds()
        {
            return new List<string> { LinkId };
        }

        public IEnumerable<string> GetMyRefPointIds()
        {
            return new[] { RefPoint };
        }

        #endregion // IGeomWithRefPt Members

        /// <summary>
        /// Ids are consecutive: seed 10 gives start "10" and end "11".
        /// </summary>
        public override void SetMyPointIds(int seed)
        {
            StartPointId = seed.ToString();
            seed++;
            EndPointId = seed.ToString();
        }

        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }

        /// <summary>
        /// Only an id at or above StartAt shifts. For example, "5" with Offset 3 and StartAt 4
        /// becomes "8", while "-1" or non-numeric text is left as it is.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            var intid = -1;
            if (int.TryParse(LinkId, out intid) && intid >= StartAt)
            {
                intid += Offset;
                LinkId = intid.ToString();
            }
        }
        /// <summary>
        /// The base class renumbers its own ids first. Then the start and end ids follow the same
        /// StartAt rule as link ids.
        /// </summary>
        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt);

            var intid = -1;
            if (int.TryParse(StartPointId, out intid) && intid >= StartAt)
            {
                intid += Offset;
                StartPointId = intid.ToString();
            }
            if (int.TryParse(EndPointId, out intid) && intid >= StartAt)
            {
                intid += Offset;
                EndPointId = intid.ToString();
            }
        }
    }
}
