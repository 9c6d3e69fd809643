/*
 * Builds one link between a start point and an end point from a list of coordinates typed as text.
 * It can also add hidden midpoints along that link. GetGeometry looks up the reference point and
 * places both points there. When that lookup succeeds, it parses the list into points that are
 * either relative to the previous point or absolute, shifts every point by the translate values,
 * and moves the start and end to the first and last result. StartPointId, the inherited PointId
 * and LinkId are stored as strings, so renumbering changes only values that parse as integers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelviRen.Enumerations;
using System.ComponentModel;
using BelviRen.SaGeometryBase;
using System.Windows;
using BelviRen.Utilities;
using SybeTraAppUtils.Conversion;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable, GeometryTypeCode(GeometryTypeCodeEnum.ParsedComplexLink), GeometrySubcategory("Complex")]
    [MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
    public class ParsedComplexLink : PointGeometryBase
    {
        /// <summary>
        /// Ids start at "-1" and the translate values at "0.0", so the int.Parse calls and numeric
        /// parses in GetGeometry succeed before anything is edited. The geometry text starts empty,
        /// which FindErrors reports.
        /// </summary>
        public ParsedComplexLink()
            : base()
        {
            LinkId = "-1"; LinkCodes = string.Empty;
            StartPointId = "-1"; StartPointCodes = string.Empty;
            LinkGeometryToParse = string.Empty;
            TranslateDx = "0.0"; TranslateDy = "0.0";
            // default to "No" for the Apply Side option
            ApplySide = "No";
        }
        [Param("Link Geometry To Parse", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
        public string LinkGeometryToParse { get; set; }

        /// <summary>
        /// The X part of the translation is multiplied by the side value in GetGeometry whatever
        /// ApplySide says, while the Y part is used as is.
        /// </summary>
        [Param("Translate Transform dX", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string TranslateDx { get; set; }

        [Param("Translate Transform dY", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string TranslateDy { get; set; }

        [Param("Start Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
        public string StartPointId { get; set; }

        [Param("Start Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string StartPointCodes { get; set; }

        [Param("Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
        public string LinkId { get; set; }

        [Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
        public string LinkCodes { get; set; }

        [Param("Apply Side to Relative Coordinates", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
        public new string ApplySide { get; set; }

        /// <summary>
        /// This class's own error comes first and base errors follow; an empty list means no
        /// problem was found.
        /// </summary>
        public override IEnumerable<string> FindErrors()
        {
            #region parameter validation
            List<String> errors = new List<string>();
            IEnumerable<String> baseErrors = base.FindErrors();
            if (LinkGeometryToParse.IsNullOrWhitespace())
            {
                errors.Add(BelviRen.Properties.Resources.GeometryToParseTextIsMissing);
            }
            if (baseErrors != null && baseErrors.Count() > 0)
            {
                errors.AddRange(baseErrors);
            }
            return errors;
            #endregion
        }


        /// <summary>
        /// Relabels the inherited PointId and PointCodes as end point fields, because StartPointId
        /// and StartPointCodes describe the other end; any other name is passed to the base.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            bool foundOne = false;
            if (propertyName == "PointCodes")
            {
                NewDisplayName = "End Point Codes";
                foundOne = true;
            }
            else if (propertyName == "PointId")
            {
                NewDisplayName = "End Point Id";
                foundOne = true;
            }
            else
            {
                foundOne = base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
            }
            return foundOne;
        }

        public override bool AllowAddLink()
        {
            return false;
        }

        #region ISaGeometromety Members

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.ParsedComplexLink;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Always returns true, so failure shows only as Exists being false on the points and link.
        /// That happens when the reference lookup fails or fewer than two coordinates parse. Points
        /// holds just the start and end, while interior parsed points become masked virtual
        /// midpoints of the link. Non-integer RefPoint, StartPointId, PointId or LinkId text makes
        /// int.Parse throw.
        /// </summary>
        public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool success = false;
            ISaPointBase StartPoint = SaRtUtils.GetRefPoint()(RefPoint, out success);
            List<ISaPointBase> points = new List<ISaPointBase>();
            List<ISaLinkBase> links = new List<ISaLinkBase>();
            SaPointBase sP0 = new SaPointBase();
            sP0.Codes = SaRtUtils.GetParamValue()(StartPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            sP0.Id = int.Parse(StartPointId);
            // Both points sit on the reference location until parsing succeeds and moves them.
            sP0.FromPoint(StartPoint.ToPoint());

            SaPointBase sP1 = new SaPointBase();
            sP1.Codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), SaRtUtils.GetSide()());
            sP1.Id = int.Parse(PointId);
            sP1.FromPoint(StartPoint.ToPoint());

            points.Add(sP0);
            points.Add(sP1);
            SaLinkBase sL0 = new SaLinkBase();
            sL0.Exists = success;
            sL0.Id = int.Parse(LinkId);
            // Link codes are evaluated with -1 as the point argument, where the point codes use
            // RefPoint.
            sL0.Codes = SaRtUtils.GetParamValue()(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), -1, SaRtUtils.GetSide()());
            sL0.GeometryId = GeometryId;
            // Text starting with Y, y, T or t counts as hidden. For example, " yes" is hidden
            // through the trimmed test, but " true" is not, because the T test skips Trim.
            sL0.IsHidden = IsHidden.ToUpper().Trim().StartsWith("Y") || IsHidden.ToUpper().StartsWith("T");
            sL0.P0 = sP0;
            sL0.P1 = sP1;
            // add the generated points to the geometry id
            foreach (SaPointBase p in points)
            {
                p.GeometryId = GeometryId;
                p.SetGeom(this);
                p.Exists = success;
            }

            if (success)
            {
                double s = SaRtUtils.GetSide()();
                double tdx = 0; double tdy = 0;
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(TranslateDx, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), s).ToString(), out tdx);
                ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(TranslateDy, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(PointId), s).ToString(), out tdy);
                // Example: dX 0.5, dY 1 and side -1 give a shift of (-0.5, 1), which is added to
                // every parsed point.
                Vector translateVect = new Vector(tdx * s, tdy);
                double applySideFactor = SaRtUtils.ParseBool()(ApplySide, null) ? s : 1;
                string geomParam = SaRtUtils.GetParamValue()(LinkGeometryToParse, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), s);
                List<Point> pts = new List<Point>();
                // Braces are removed and the text is split on ';'. Each entry starting with '[' is
                // relative to the previous point; any other entry is absolute. For example,
                // "{[1,0];[2,-1]}" with the reference point at (10,5) and a side factor of 1 gives
                // (11,5) and then (13,4). The '[' test ignores leading spaces, so " [1,0]"
                // counts as relative.
                string[] locations = geomParam.Replace("{", string.Empty).Replace("}", string.Empty).Split(";".ToCharArray()); // parse the locations
                // Fewer than two entries leaves pts empty, so a single entry such as "[1,0]" makes
                // the whole element non-existent. A trailing ';' adds an empty entry, which is
                // skipped further down.
                if (locations.HasNOrMoreItems(2))
                {
                    // The reference point seeds lastPoint but is never added to pts, so the first
                    // parsed point, not the reference, becomes the start point.
                    Point lastPoint = StartPoint.ToPoint();
                    foreach (string loc in locations)
                    {
                        string[] nums = loc.Replace("[", string.Empty).Replace("]", string.Empty).Split(",".ToCharArray());
                        string[] coords = nums.Select((str) => { return str.Trim(); }).ToArray();
                        // Entries without exactly two comma-separated parts, or whose numbers fail
                        // to parse, are skipped without changing lastPoint. A following relative
                        // entry then continues from the last good point.
                        if (coords.HasNItems(2))
                        {
                            if (loc.TrimStart().StartsWith("["))
                            {
                                // relative coords
                                double coordX = double.NaN; double coordY = double.NaN;
                                if (ConversionUtils.TryParseDouble(coords.First(), out coordX) &&
                                    ConversionUtils.TryParseDouble(coords.Last(), out coordY))
                                {
                                    Vector rel = new Vector(coordX * applySideFactor, coordY);
                                    lastPoint = lastPoint + rel; // lastPoint has the reference point and any preceding relative points
                                    pts.Add(lastPoint);
                                }
                            }
                            else
                            {
                                // absolute coordinates
                                double coordX = double.NaN; double coordY = double.NaN;
                                if (ConversionUtils.TryParseDouble(coords.First(), out coordX) &&
                                    ConversionUtils.TryParseDouble(coords.Last(), out coordY))
                                {
                                    // An absolute entry restarts the chain, so later relative
                                    // entries build on it instead of on the reference point.
                                    lastPoint = new Point(coordX, coordY); // lastPoint has the absolute coordinates
                                    pts.Add(lastPoint);
                                }
                            }
                        }
                    }
                }
                // A single point cannot form a link, so the start, the end and the link are all
                // marked as not existing.
                if (pts.HasNOrFewerItems(1))
                {
                    sP0.Exists = false; sP1.Exists = false; sL0.Exists = false;
                }
                else
                {
                    // now translate the points
                    pts = pts.Select((p) => { return p + translateVect; }).ToList();

                    // With the earlier example and no translation, the start becomes (11,5) and
                    // the end (13,4).
                    sP0.FromPoint(pts.First()); sP1.FromPoint(pts.Last());
                    // add the midpoints if we have more than one point besides the start
                    if (pts.HasNOrMoreItems(3))
                    {
                        // Interior points, meaning all but the first and last, become midpoints.
                        // For four parsed points the range starts at index 1 and takes 2.
                        sL0.AddMidpoints(pts.GetRange(1, pts.Count - 2).Select((p) =>
                        {
                            SaPointBase spb = new SaPointBase();
                            spb.FromPoint(p);
                            spb.Id = -1;
                            spb.IsVirtual = true;
                            spb.GeometryId = GeometryId;
                            spb.SetGeom(this);
                            spb.PointType = PointTypeEnum.Masked;
                            return spb;
                        }));
                    }
                }
            }

            links.Add(sL0);
            Points = points;
            Links = links;
            Shapes = null;
            return true;
        }

        /// <summary>
        /// Returns -1 for any text that does not parse as an integer.
        /// </summary>
        private int GetIdFromString(string id)
        {
            int pid = -1;
            if (!int.TryParse(id, out pid))
            {
                pid = -1;
            }
            return pid;
        }

        /// <summary>
        /// For the start or end id, returns "(id)" followed by " Codes: ..." when codes are set,
        /// and an empty string for any other id. If both ids are equal, the start branch wins.
        /// </summary>
        public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
        {
            string retstr = string.Empty;
            if (Id == StartPointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + StartPointId + ")");
                if (StartPointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(StartPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
                    sb = sb.Append(" Codes: " + codes);
                }
                retstr = sb.ToString();
                sb.Length = 0; sb = null;
            }
            else if (Id == PointId)
            {
                StringBuilder sb = new StringBuilder();
                sb = sb.Append("(" + PointId + ")");
                if (PointCodes.Trim() != string.Empty)
                {
                    string codes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
                    sb = sb.Append(" Codes: " + codes);
                }
                retstr = sb.ToString();
                sb.Length = 0; sb = null;
            }
            return retstr;
        }

        public override List<string> GetMyPointIds()
        {
            // Start id first and end id second, matching the order in which SetMyPointIds assigns
            // them.
            return new[] { StartPointId, PointId }.ToList();
        }

        public override void SetMyPointIds(int seed)
        {
            // Consecutive ids: seed 5 gives start "5" and end "6".
            StartPointId = seed.ToString(); seed++;
            PointId = seed.ToString();
        }

        public override void OffsetPointIds(int Offset, int StartAt)
        {
            // StartPointId is shifted here only when it parses and is at least StartAt. For
            // example, Offset 10 and StartAt 3 turn "4" into "14" and leave "2" or "-1" alone.
            base.OffsetPointIds(Offset, StartAt);
            int pid = -1;
            if (int.TryParse(StartPointId, out pid) && pid >= StartAt)
            {
                pid = pid + Offset;
                StartPointId = pid.ToString();
            }
        }

        public override List<string> GetMyLinkIds()
        {
            return new[] { LinkId }.ToList();
        }

        public override void SetMyLinkIds(int seed)
        {
            LinkId = seed.ToString();
        }

        /// <summary>
        /// The base is not called here. LinkId moves only when it parses and is at least StartAt,
        /// so the default "-1" stays unless StartAt is -1 or lower.
        /// </summary>
        public override void OffsetLinkIds(int Offset, int StartAt)
        {
            int lid = -1;
            if (int.TryParse(LinkId, out lid) && lid >= StartAt)
            {
                lid = lid + Offset;
                LinkId = lid.ToString();
            }
        }

        #endregion
    }
}
