/*
 * Builds a link between two new points that follow a chain of target links, then shifts that path
 * sideways by a distance. Each new point starts from its own reference point and can take its own
 * offset parameter. GetGeometry resolves both references and picks start and end target links from
 * listed ids or codes. It builds a path between the points along those links, merges collinear
 * segments and offsets the path. The ends become the two points and the interior becomes hidden
 * midpoints. The remaining overrides manage the start point id, the inherited end point id, the
 * single link id, labels and editor validation.
 */
using BelviRen.AssemblyInfo.PropertyAttributes;
using BelviRen.GsaGeometry.Links;
using BelviRen.GsaGeometry.Parameter;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Windows;
using System.Windows.Media;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using BelviRen.Enumerations;
using BelviRen.Utilities;
using fastJSON;
using MoreLinq;
using StringExtensions = BelviRen.Utilities.StringExtensions;
using BelviRen.GsaGeometry.Logical.ReferenceParameter;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Points_Complex
{
    /// <summary>
    /// The parallel offset link provides a little different functionality than
    /// the normal offset link.  With the normal offset link, you provide a 
    /// starting reference point and an offset distance.  The point is offset from the
    /// specified reference point directly to the right or to the left of the reference
    /// point.  You have to manage link overlaps (when an offset point falls on the baseline.
    /// 
    /// With the Parallel offset link you will have two points and a single link
    /// between them.  Each point has a reference, so I consider the link to
    /// have a starting reference and an end reference.  The offset parameter is applied
    /// to each of the points individually.  
    /// 
    /// The baseline of the link is not used for calculation of offset - instead the offset
    /// value is used to determine where on the specified target links the new points will
    /// be mapped.  This element can be used to make sidewalks immune to baseline changes, for
    /// example.
    /// </summary>
    [Serializable()]
    [GeometrySubcategory("Complex")]
    [MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
    [GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.OffsetLinkParallel)]
    public class OffsetLinkParallel : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {

        /// <summary>
        /// Filled by GetRefPoint in each GetGeometry call and kept on the instance. The existence
        /// flags decide whether the new points and link exist.
        /// </summary>
        protected bool Origin0Exists = false;
        protected bool Origin1Exists = false;
        protected ISaPointBase Origin0 = null;
        protected ISaPointBase Origin1 = null;
        protected IEnumerable<Point> OffsetLinkPoints = null;

        #region Constructors

        public OffsetLinkParallel()
            : base()
        {
            // Ids are kept as strings and later read with int.Parse, so each must hold an integer.
            // Here they start as "-1".
            LinkId = "-1";
            LinkCodes = string.Empty;
            Distance = "-1.0";
            OffsetTargetStart = string.Empty;
            OffsetTargetEnd = string.Empty;
            StartPointId = "-1";
            StartPointCodes = string.Empty;
            EndRefPoint = "-1";
            TargetLinkCodes = string.Empty;
            TargetLinkIds = string.Empty;
        }

        #endregion

        #region Properties

        [Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetLinkCodes { get; set; }

        [Param("Target Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetLinkIds { get; set; }
        #endregion

        #region IRequiresSetDefaultValuesInEditor
        /// <summary>
        /// Only Distance receives an application-settings default. The other properties keep their
        /// constructor values.
        /// </summary>
        public void SetDefaultValues()
        {
            //How much offset to supply?
            Distance = Properties.Settings.Default.DefaultDistance.ToString();
        }

        #endregion
        #region Properties

        [Param("(End) Reference Point Id", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string EndRefPoint { get; set; }

        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string StartPointId { get; set; }

        [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string StartPointCodes { get; set; }

        [Param("Offset Target (Start) Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTargetStart { get; set; }

        [Param("Offset Target (End) Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTargetEnd { get; set; }

        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        [Param("Distance", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string Distance { get; set; }

        #endregion

        #region Override Methods
        /// <summary>
        /// Reports a missing Distance, and a missing target, when both TargetLinkCodes and
        /// TargetLinkIds are blank. Base errors are added after these.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            List<String> MyErrors = new List<String>();
            IEnumerable<String> BaseErrors = base.FindErrors();
            if (StringExtensions.IsNullOrWhitespace(this.Distance)) MyErrors.Add(Properties.Resources.MissingDistanceValue);
            if (StringExtensions.IsNullOrWhitespace(TargetLinkCodes) && StringExtensions.IsNullOrWhitespace(TargetLinkIds)) MyErrors.Add(Properties.Resources.TargetLinkListOrCodeListNotSpecified);
            if (BaseErrors != null && BaseErrors.Count() > 0) MyErrors.AddRange(BaseErrors);
            return MyErrors;
        }

        /// <summary>
        /// The inherited PointCodes, PointId and RefPoint act as the end point codes, end point id
        /// and start reference, so their editor labels are changed. Other names fall through to the
        /// base class.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            bool Success = false;
            if (propertyName == "PointCodes")
            {
                NewDisplayName = "End Point Codes";
                Success = true;
            }
            else if (propertyName == "PointId")
            {
                NewDisplayName = "End Point Id";
                Success = true;
            }
            else if (propertyName == "RefPoint")
            {
                NewDisplayName = "(Start) Reference Point Id";
                Success = true;
            }
            else
            {
                Success = base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
            }
            return Success;
        }

        /// <summary>
        /// Returns false, so the editor is told this element does not allow adding a link.
        /// </summary>
        public override bool AllowAddLink()
        {
            return false;
        }

        #endregion

        #region Override Geometry Base Method

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.OffsetLinkParallel;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(SaMode Mode,
                                        SubassemblyRuntimeUtilities SaRtUtils,
                                        out IEnumerable<ISaPointBase> Points,
                                        out IEnumerable<ISaLinkBase> Links,
                                        out IEnumerable<ISaShapeBase> Shapes)
        {
            ////check if the start and end points are valid
            Origin0 = SaRtUtils.GetRefPoint()(RefPoint, out Origin0Exists);
            Origin1 = SaRtUtils.GetRefPoint()(EndRefPoint, out Origin1Exists);

            bool RequestedPointsExist = Origin0Exists && Origin1Exists;

            //Make new points - these will be the points we connect with the target
            //link
            List<ISaPointBase> MyPoints = new List<ISaPointBase>();
            List<ISaLinkBase> MyLinks = new List<ISaLinkBase>();
            SaPointBase NewPoint0 = new SaPointBase();
            // Codes for both points are resolved as parameters in the context of the start
            // reference id and the current side.
            NewPoint0.Codes = SaRtUtils.GetParamValue()(this.StartPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
            NewPoint0.Id = int.Parse(StartPointId);
            // Each new point first copies its reference point's position. Offsets and the final
            // placement are applied below.
            NewPoint0.FromPoint(Origin0.ToPoint());

            SaPointBase NewPoint1 = new SaPointBase();
            NewPoint1.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
            NewPoint1.Id = int.Parse(PointId);
            NewPoint1.FromPoint(Origin1.ToPoint());

            MyPoints.Add(NewPoint0);
            MyPoints.Add(NewPoint1);

            SaLinkBase pNewLink = new SaLinkBase();
            pNewLink.Exists = RequestedPointsExist;
            pNewLink.Id = int.Parse(LinkId);
            pNewLink.Codes = SaRtUtils.GetParamValue()(this.LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), -1, SaRtUtils.GetSide()());
            pNewLink.GeometryId = this.GeometryId;
            // Hidden when the IsHidden text begins with Y or T, so values such as "Yes" or "true"
            // hide the link.
            pNewLink.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
            pNewLink.P0 = NewPoint0;
            pNewLink.P1 = NewPoint1;
            // Both points share this element's geometry id and the same existence as the link.
            foreach (SaPointBase pt in MyPoints)
            {
                pt.GeometryId = this.GeometryId;
                pt.SetGeom(this);
                pt.Exists = RequestedPointsExist;
            }
            if (RequestedPointsExist)
            {
                double side = SaRtUtils.GetSide()();
                //Resolve the start and end offset values.  If the parameter is not provided
                //or if the parameter text is unable to be parsed to a double then we just use
                //the offset from the target points.  Otherwise we apply the specified offset.
                string offset = SaRtUtils.GetParamValue()(this.OffsetTargetStart, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
                // NaN marks "no offset given". Empty text or text equal to NaN's string form
                // leaves it NaN, so the point keeps its reference offset.
                double offsetd = double.NaN;

                if (string.Empty != offset && double.NaN.ToString() != offset)
                {
                    ConversionUtils.TryParseDouble(offset, out offsetd);
                    // A parsed value is mirrored by side. For example, "3.5" on side -1 places the
                    // start point at offset -3.5.
                    offsetd *= side;
                }
                NewPoint0.Offset = double.IsNaN(offsetd) ? Origin0.Offset : offsetd;


                // The end point repeats the same resolution using OffsetTargetEnd and Origin1.
                offset = SaRtUtils.GetParamValue()(this.OffsetTargetEnd, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
                offsetd = double.NaN;

                if (string.Empty != offset && double.NaN.ToString() != offset)
                {
                    ConversionUtils.TryParseDouble(offset, out offsetd);
                    offsetd *= side;
                }
                NewPoint1.Offset = double.IsNaN(offsetd) ? Origin1.Offset : offsetd;

                List<ISaLinkBase> links = new List<ISaLinkBase>();

                // Ids are split on commas. Entries that fail to parse become -1 and are dropped
                // with other negatives. Only links that resolve and exist are kept.
                if (!string.IsNullOrWhiteSpace(this.TargetLinkIds))
                {
                    string[] ids = this.TargetLinkIds.Split(",".ToCharArray());
                    int[] id2 = ids.Select(id => GetIdFromString(id)).Where(id => id >= 0).ToArray();
                    IEnumerable<ISaLinkBase> links2 = id2.Select(id => SaRtUtils.GetLink()(id.ToString())).Where(lnk => lnk != null && lnk.Exists == true);
                    if (links2.Count() > 0)
                    {
                        links.AddRange(links2);
                    }
                }
                // Adds every existing link whose codes match TargetLinkCodes. A link matched by
                // both id and code appears twice in the list.
                if (!string.IsNullOrWhiteSpace(this.TargetLinkCodes))
                {
                    IEnumerable<ISaLinkBase> lnks = SaRtUtils.GetAllLinks()().Where(lnk => lnk.Exists == true && LinkUtilities.ValidateLinkCodes(lnk.Codes, this.TargetLinkCodes));
                    if (lnks.Count() > 0)
                    {
                        links.AddRange(lnks);
                    }
                }

                // First pass: a link is a target when one of its end points has the same id as the
                // new point. The loop stops as soon as both targets are set, so an earlier match
                // can be replaced before that.
                SaLinkBase target0Link = null, target1Link = null;
                foreach (SaLinkBase lnk in links)
                {
                    if (lnk.P0.Id == NewPoint0.Id || lnk.P1.Id == NewPoint0.Id)
                    {
                        target0Link = lnk;
                        if(target1Link != null)
                        {
                            break;
                        }
                    }
                    if (lnk.P0.Id == NewPoint1.Id || lnk.P1.Id == NewPoint1.Id)
                    {
                        target1Link = lnk;
                        if(target0Link != null)
                        {
                            break;
                        }
                    }
                }
                // Fallback for a point without an id match: the first candidate link that the
                // point lies on geometrically.
                if (target0Link == null)
                {
                    foreach (SaLinkBase lnk in links)
                    {
                        if (LinkUtilities.IsOnLink(NewPoint0, lnk))
                        {
                            target0Link = lnk;
                            break;
                        }
                    }
                }
                if (target1Link == null)
                {
                    foreach (SaLinkBase lnk in links)
                    {
                        if (LinkUtilities.IsOnLink(NewPoint1, lnk))
                        {
                            target1Link = lnk;
                            break;
                        }
                    }
                }

                List<Vector> pathSegments = new List<Vector>();
                bool success = false;
                // With no start or end target, success stays false and the link is reported as
                // nonexistent.
                if (target0Link != null && target1Link != null)
                {
                    // Both points are on one link, so the path is the part of that link's point
                    // chain between them.
                    if (target0Link.Id == target1Link.Id)
                    {
                        pathSegments.AddRange(
                            LinkUtilities.GetPartialPath(
                                NewPoint0.ToPoint(),
                                NewPoint1.ToPoint(),
                                target0Link.GetAllPoints().Select(p => p.ToPoint()).ToArray()));
                        success = true;
                    }
                    else
                    {
                        // The points are on different links, so MakePath searches the candidate
                        // links, given the end target id, and fills pathSegments.
                        success = LinkUtilities.MakePath(NewPoint0.ToPoint(), NewPoint1.ToPoint(), target1Link.Id, links.Cast<SaLinkBase>().ToArray(), pathSegments);
                        if (!success)
                        {
                            pathSegments.Clear();
                            success = LinkUtilities.MakePath(NewPoint0.ToPoint(), NewPoint1.ToPoint(), target1Link.Id, links.Cast<SaLinkBase>().ToArray(), pathSegments);
                        }
                    }
                }
                // Existence now depends only on whether a path was found, replacing the earlier
                // reference check.
                pNewLink.Exists = success;
                if (success)
                {
                    // Each segment is flagged when its direction fuzzily matches the previous raw
                    // segment. Vector is a value type, so normalizing the copies leaves the stored
                    // segments unchanged.
                    var temp = new List<Tuple<Vector, bool>>();
                    foreach (var v in pathSegments)
                    {
                        if (temp.Count == 0)
                        {
                            temp.Add(new Tuple<Vector, bool>(v, false));
                        }
                        else
                        {
                            Vector v0 = temp.Last().Item1;
                            v0.Normalize();
                            Vector vt = v;
                            vt.Normalize();
                            var tuple = new Tuple<Vector, bool>(v, MathUtils.FuzzyEquals(vt, v0));
                            temp.Add(tuple);
                        }
                    }
                    // Flagged segments are added into the last kept vector. For example, (2,0),
                    // (3,0), (0,1) become (5,0), (0,1).
                    var path = new List<Vector>();
                    foreach (var t in temp)
                    {
                        if (t.Item2)
                        {
                            path[path.Count - 1] += t.Item1;
                        }
                        else
                        {
                            path.Add(t.Item1);
                        }
                    }
                    // The merged list replaces the raw segments only when merging removed at least
                    // one segment.
                    if (path.Count != pathSegments.Count)
                    {
                        pathSegments.Clear();
                        pathSegments.AddRange(path);
                    }

                    // Distance is resolved as a parameter and parsed. It starts at 0 before
                    // parsing.
                    double dist = 0d;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Distance, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out dist);

                    Point start = NewPoint0.ToPoint();
                    // The offset path starts from the start point and follows the merged segments
                    // at the given distance.
                    IEnumerable<Point> offsetPath = LinkUtilities.OffsetPathParallel(pathSegments, start, dist);
                    // The first and last offset points become the two link ends. Any points in
                    // between become virtual, masked midpoints with id -1.
                    if (offsetPath.HasNOrMoreItems(2))
                    {
                        NewPoint0.FromPoint(offsetPath.First());
                        NewPoint1.FromPoint(offsetPath.Last());
                        if (offsetPath.HasNOrMoreItems(3))
                        {
                            for (int i = 1; i < offsetPath.Count() - 1; i++)
                            {
                                SaPointBase pt = new SaPointBase();
                                pt.FromPoint(offsetPath.ElementAt(i));
                                pt.Id = -1;
                                pt.IsVirtual = true;
                                pt.GeometryId = this.GeometryId;
                                pt.SetGeom(this);
                                pt.PointType = PointTypeEnum.Masked;
                                pNewLink.AddMidpoint(pt);
                            }
                        }
                    }
                }
            }
            // The link is always returned, and the method returns true even when no path was
            // found.
            MyLinks.Add(pNewLink);

            Points = MyPoints;
            Links = MyLinks;
            Shapes = null;

            return true;
        }

        /// <summary>
        /// Returns -1 for text that is not an integer. The caller filters out negative ids.
        /// </summary>
        private int GetIdFromString(string id)
        {
            int i = -1;
            if (!int.TryParse(id, out i))
            {
                i = -1;
            }
            return i;
        }
        #endregion

        #region Implementation of pointobjectbase virtuals
        /// <summary>
        /// Labels are "(id)", followed by " Codes: " and the resolved codes when codes are set.
        /// Codes are resolved with no point lookup and side 1.0. Ids that match neither point get
        /// an empty label.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string LabelText = string.Empty;
            if (Id == this.StartPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + StartPointId + ")");
                if (this.StartPointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.StartPointCodes,
                        this.GetParentSubassembly(),
                        null,
                        GetPointCodesMethod,
                        1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                LabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            else if (Id == this.PointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + PointId + ")");
                if (this.PointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(
                        this.PointCodes,
                        this.GetParentSubassembly(),
                        null,
                        GetPointCodesMethod,
                        1.0);
                    sb = sb.Append(" Codes: " + codes);
                }
                LabelText = sb.ToString();
                sb.Length = 0;
                sb = null;
            }
            return LabelText;
        }
        #endregion

        #region Override pointobjectbase virtuals
        public override List<string> GetMyPointIds()
        {
            // Start point first, then the inherited end point.
            return (new string[] { StartPointId, base.PointId }).ToList();
        }

        public override void SetMyPointIds(int seed)
        {
            // Consecutive ids: seed 10 gives start 10 and end 11.
            StartPointId = seed.ToString();
            seed++;
            PointId = seed.ToString();
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            base.OffsetPointIds(Offset, StartAt); //the points in the link are offset

            int id = -1;
            // The start id shifts only when it is numeric and at least StartAt. For example,
            // Offset 5 and StartAt 3 turn 4 into 9 and leave 2 unchanged.
            if (int.TryParse(StartPointId, out id))
            {
                if (id >= StartAt)
                {
                    id += Offset;
                    StartPointId = id.ToString();
                }
            }
        }

        #endregion

        #region Implementation of Linkbase virtuals
        public override List<string> GetMyLinkIds()
        {
            // One link per element, so the list holds only LinkId.
            return (new string[] { this.LinkId }).ToList();
        }

        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }

        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            // Same rule as the point ids: a numeric LinkId at or above StartAt is increased by
            // Offset, and any other value is left unchanged.
            int id = -1;
            if (int.TryParse(this.LinkId, out id))
            {
                if (id >= StartAt)
                {
                    id += Offset;
                    this.LinkId = id.ToString();
                }
            }
        }

        #endregion
    }
}
