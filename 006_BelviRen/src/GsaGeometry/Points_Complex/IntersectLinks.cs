/*
 * Places one point where a line drawn from the reference point at a chosen slope crosses the n-th
 * distinct target link, and can store that link's id in a subassembly variable. GetGeometry
 * gathers candidate links from an id list and from a code list. It resolves slope, box limits and
 * n through the runtime parameter resolver, then walks each link segment by segment. Each crossing
 * must pass the optional box test and lie within its segment, and only the first one per link is
 * recorded. The search stops once n links have been recorded, and the last recorded entry supplies
 * the point and the link id.
 */
namespace BelviRen.GsaGeometry.Points_Complex
{
    using BelviRen.Enumerations;
    using BelviRen.GsaGeometry;
    using BelviRen.Properties;
    using BelviRen.SaGeometryBase;

    using System;
    using System.Linq;
    using System.Xml.Serialization;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Windows;

    /// <summary>
    /// Point that represents the intersection of 2 links
    /// </summary>
    [Serializable()]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.IntersectLinks)]
    [GeometrySubcategory("Intersections")]
    public class IntersectLinks : PointGeometryBase
    {
        private double _tol = 1.0e-6;
        /// <summary>
        /// Constructor
        /// </summary>
        public IntersectLinks()
        {
            // Empty target lists add no candidates, and empty limit strings leave that side of the
            // box open, because they fail to parse and stay NaN.
            this.TargetLinkCodes = String.Empty;
            this.TargetLinkIds = String.Empty;
            // Kept as text because GetGeometry resolves it with GetParamValue before parsing; if
            // parsing fails, Settings.Default.DefaultSlope is used instead.
            this.Slope = "-0.25";
            this.nThIntersection = "1";
            this.UseGeometryLimits = "No";
            this.MinElevation = String.Empty;
            this.MinOffset = String.Empty;
            this.MaxElevation = String.Empty;
            this.MaxOffset = String.Empty;
            this.IntersectedLinkId = String.Empty;
        }

        /// <summary>
        /// Code assigned to this geometry type
        /// </summary>
        /// <returns></returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.IntersectLinks;
        }

        /// <summary>
        /// The links to test against
        /// </summary>
        [Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
        public string TargetLinkCodes { get; set; }

        /// <summary>
        /// Comma-separated link ids; entries that are not non-negative integers are dropped. A link
        /// named here and also matched by code enters the candidate list twice, but the per-id
        /// dictionary in GetGeometry records it once.
        /// </summary>
        [Param("Target Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
        public string TargetLinkIds { get; set; }

        /// <summary>
        /// The measured slope
        /// </summary>
        [Param("Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string Slope { get; set; }

        /// <summary>
        /// The nth encountered link to find intersection with
        /// </summary>
        [Param("n-th Intersection", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
        public virtual string nThIntersection { get; set; }

        /// <summary>
        /// Uses the 4 params below to limit a search for a valid intersection
        /// </summary>
        [Param("Restrict Intersection to Box", ParamAttribute.ParamTypeEnum.BoolYesNo, false, Category = "Geometry")]
        public virtual string UseGeometryLimits { get; set; }

        /// <summary>
        /// Minimum Offset (X value) to a valid intersection, but only if UseGeomtryLimits is true.
        /// </summary>
        [Param("Min Offset", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
        public virtual string MinOffset { get; set; }

        /// <summary>
        /// Maximum Offset (X value) to a valid intersection, but only if UseGeomtryLimits is true.
        /// </summary>
        [Param("Max Offset", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
        public virtual string MaxOffset { get; set; }

        /// <summary>
        /// Minimum Elevation (Y value) to a valid intersection, but only if UseGeomtryLimits is true.
        /// </summary>
        [Param("Min Elevation", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
        public virtual string MinElevation { get; set; }

        /// <summary>
        /// Maximum Elevation (Y value) to a valid intersection, but only if UseGeomtryLimits is true.
        /// </summary>
        [Param("Max Elevation", ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
        public virtual string MaxElevation { get; set; }

        /// <summary>
        /// The Id of the discovered intersected link, if an SA variable name is specified
        /// </summary>
        [Param("Intersected Link Id", ParamAttribute.ParamTypeEnum.VarName, false, Category = "Postback Result Targets")]
        public virtual string IntersectedLinkId { get; set; }

        /// <summary>
        /// List of variables that will be changed by this subassembly.
        /// </summary>
        /// <returns></returns>
        protected override IEnumerable<string> GetModifiedVariablesImplement()
        {
            // A blank or whitespace-only name reports no modified variable, which matches
            // GetGeometry skipping SetVariableValue in that case.
            if (!String.IsNullOrEmpty(this.IntersectedLinkId.Trim()))
            {
                return new string[] { this.IntersectedLinkId };
            }
            return new string[]{};
        }

        /// <summary>
        /// True when the geometry PRE-requisite geometries exist
        /// </summary>
        /// <returns></returns>
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        /// <summary>
        /// Helper function to parse a single link Id, returning -1 when it is not a number
        /// </summary>
        private int GetIdFromString(String id)
        {
            var _id = -1;
            // Integer parsing accepts surrounding whitespace, so " 7" gives 7 while "7a" fails.
            if (!int.TryParse(id, out _id))
            {
                // TryParse leaves 0 on failure, which is a valid id, so -1 is restored to make the
                // caller's id >= 0 filter drop the entry.
                _id = -1;
            }

            return _id;
        }

        /// <summary>
        /// Helper function for returning true if the TargetCodes string contains any of the provided linkCodes
        /// </summary>
        /// <param name="linkCodes"></param>
        /// <param name="TargetCodes"></param>
        /// <returns></returns>
        private bool ValidateLinkCodes(String linkCodes, String TargetCodes)
        {
            bool result = false;
            // Both lists are split on commas and trimmed, and matching is exact and
            // case-sensitive; e.g. link codes "Top, Pave" against targets "Pave,Shoulder" match on
            // "Pave". An empty entry such as the middle of "A,,B" matches a link whose code list
            // is empty.
            var tcodes = TargetCodes.Split(",".ToCharArray()).Select(s => s.Trim()).ToList();
            var lc = (from s in linkCodes.Split(",".ToCharArray()) select s.Trim()).ToArray();
            if (tcodes.Count > 0 && lc.Count() > 0)
            {
                foreach (var s in lc)
                {
                    if (tcodes.Contains(s))
                    {
                        result = true;
                        break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Helper method for determining if a point falls in the designated box space.
        /// </summary>
        /// <param name="p"></param>
        /// <param name="minX"></param>
        /// <param name="maxX"></param>
        /// <param name="minY"></param>
        /// <param name="maxY"></param>
        /// <param name="side"></param>
        /// <returns></returns>
        private bool IsInsideBox(Point p, double minX, double maxX, double minY, double maxY, double side)
        {
            bool result = true;
            //X Axis
            var X = p.X * side;
            // A NaN bound means that bound is absent, so a missing min or max leaves that side
            // open, and both missing accepts any X.
            if (Double.IsNaN(minX))
            {
                result = Double.IsNaN(maxX) || X <= maxX;
            }
            else if (Double.IsNaN(maxX))
            {
                result = minX <= X;
            }
            else
            {
                result = minX <= X && X <= maxX;
            }

            // Y is tested only when X already passed, and a missing Y bound works the same way as
            // for X.
            if (result)
            {
                if (Double.IsNaN(minY))
                {
                    result = Double.IsNaN(maxY) || p.Y <= maxY;
                }
                else if (Double.IsNaN(maxY))
                {
                    result = minY <= p.Y;
                }
                else
                {
                    result = minY <= p.Y && p.Y <= maxY;
                }
            }

            return result;
        }

        /// <summary>
        /// Inclusive range test that does not depend on bound order: (3, 5, 1) and (3, 1, 5) both
        /// return true.
        /// </summary>
        private static bool IsValueInLimits(double testval, double lim0, double lim1)
        {
            double a = Math.Min(lim0, lim1);
            double b = Math.Max(lim0, lim1);
            return (a <= testval && testval <= b);
        }

        private bool IsOnSegment(Point testPt, Point startPt, Point endPt)
        {
            var d = endPt - startPt;



            // A vertical segment is checked on Y alone, so the computed X of the crossing is not
            // compared with the segment's exact X; a horizontal segment is checked on X alone.
            if (d.X == 0)
            {
                return IsValueInLimits(testPt.Y, startPt.Y, endPt.Y);
            }
            else if (d.Y == 0)
            {
                return IsValueInLimits(testPt.X, startPt.X, endPt.X);
            }
            else
            {
                // Rect built from two corners covers their bounding box whatever their order, and
                // Contains includes the edges. Since the crossing lies on the segment's line,
                // being inside that box means it lies within the segment's extent.
                var rect = new Rect(startPt, endPt);
                return rect.Contains(testPt);
            }
        }

        /// <summary>
        /// Get geometry delegate
        /// </summary>
        /// <param name="Mode">Current mode</param>
        /// <param name="SaRtUtils">Mode specific runtime functions provided by the framework</param>
        /// <param name="Points">Out points</param>
        /// <param name="Links">Out links</param>
        /// <param name="Shapes">Auto generated face shapes that represent surface areas enclosed by links</param>
        /// <returns></returns>
        public override bool GetGeometry(
            SaMode Mode,
            GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            // Scratch value reused as the out target of each parse below.
            double _a = 0;
            double _Slope = Settings.Default.DefaultSlope;

            Boolean RefPointExists = false;
            // Yields the reference point and whether it exists; the existence flag decides the
            // branch below and the final Exists value.
            ISaPointBase refPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out RefPointExists);

            ISaPointBase pt_p0 = new SaPointBase();
            System.Windows.Point pt = new System.Windows.Point();
            // Side factor that later scales the search slope and the X coordinate used in the box
            // test.
            double side = SaRtUtils.GetSide()();

            List<ISaLinkBase> targetLinks = new List<ISaLinkBase>();

            #region Filtering Target Links
            //Check for links in TargetLinkIds
            if (!(String.IsNullOrWhiteSpace(TargetLinkIds)))
            {
                var targetids = TargetLinkIds.Split(",".ToCharArray());
                // Non-numeric or negative ids are discarded, and the rest are looked up, keeping
                // only links that are found and exist.
                int[] _id = targetids.Select(id => GetIdFromString(id)).Where(id => (id >= 0)).ToArray();
                var linksLD = _id.Select(id => SaRtUtils.GetLink()(id.ToString())).Where(lnk => lnk != null && lnk.Exists);

                if (linksLD.Count() > 0)
                {
                    targetLinks.AddRange(linksLD);
                }
            }



            //Check for links in TargetLinkCodes
            if (!(String.IsNullOrWhiteSpace(TargetLinkCodes)))
            {
                var allLinks = SaRtUtils.GetAllLinks()();
                // Any existing link whose codes share at least one entry with TargetLinkCodes
                // becomes a candidate.
                var linksLD = allLinks.Where(lnk => lnk.Exists && ValidateLinkCodes(lnk.Codes, TargetLinkCodes));

                if (linksLD.Count() > 0)
                {
                    targetLinks.AddRange(linksLD);
                }
            }
            #endregion

            var foundIntersection = false;
            // Layout mode always searches, even with no ref point or candidates, in which case the
            // loop finds nothing and the point falls back to the ref point. Otherwise both a ref
            // point and at least one candidate are needed, or the point is placed directly on the
            // ref point.
            if (Mode == SaMode.gseLayout || (RefPointExists && targetLinks.Count > 0))
            {
                var useGeometryLimits = SaRtUtils.GetParamValue()(this.UseGeometryLimits, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
                // An empty resolved value counts as "No"; otherwise ParseBool decides using the
                // helper's default true strings.
                var bUseGeometryLimits = (!String.IsNullOrWhiteSpace(useGeometryLimits) && SaRtUtils.ParseBool()(useGeometryLimits, GsaGeometryHelper.GetDefaultTrueValStrings()));


                // Every box bound starts as NaN, meaning open, and stays open unless its parameter
                // resolves to a number.
                double minX = Double.NaN, maxX = Double.NaN, minY = Double.NaN, maxY = Double.NaN;
                if (bUseGeometryLimits)
                {
                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MinOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out _a))
                    {
                        minX = _a;
                    }

                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MaxOffset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out _a))
                    {
                        maxX = _a;
                    }

                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MinElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out _a))
                    {
                        minY = _a;
                    }

                    if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.MaxElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out _a))
                    {
                        maxY = _a;
                    }
                }

                if (SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Slope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out _a))
                {
                    _Slope = _a;
                }

                _a = 0;
                // Mirrors the slope with the side factor; e.g. the default "-0.25" with side -1
                // searches along +0.25.
                _Slope *= side;
                // Outside layout, links whose endpoints do not exist are skipped.
                var linksToCheck = (Mode == SaMode.gseLayout) ? targetLinks : targetLinks.Where(link => link.Exists && link.LinkEndpointsExist());

                var i = 1;
                // An unparsable n means the first intersection. An n of 0 or less stops the search
                // after the first segment examined, because the count check is then true at once.
                if(!int.TryParse(this.nThIntersection, out i))
                {
                    i = 1;
                }


                // Keyed by link id, holding the first qualifying crossing on that link, so each
                // link counts once toward n.
                Dictionary<int, System.Windows.Point> llinks = new Dictionary<int, System.Windows.Point>();
                
                foreach (var link in linksToCheck)
                {
                    var pts = link.GetAllPoints();
                    // Consecutive point pairs form segments; a link with fewer than two points
                    // contributes none.
                    for (var index = 0; index < pts.Count()-1; index++)
                    {
                        var p0 = pts.ElementAt(index);
                        var p1 = pts.ElementAt(index + 1);

                        var vec = p0.ToPoint() - p1.ToPoint();
                        var _s = RoundedSlopeGeometryHelper.GetSlope(vec);
                        System.Windows.Point p2 = new System.Windows.Point();

                        // The ref point is passed with the search slope and the segment start with
                        // the segment slope; only a reported crossing goes on to the tests.
                        if (GsaGeometryHelper.IntersectLines(refPoint.ToPoint(), p0.ToPoint(), _Slope, _s, out p2))
                        {
                            if (!bUseGeometryLimits || this.IsInsideBox(p2, minX, maxX, minY, maxY, side))
                            {
                                // Within-segment test and the first-crossing-per-link rule; later
                                // segments of an already recorded link are ignored.
                                if (this.IsOnSegment(p2, p0.ToPoint(), p1.ToPoint()) && !llinks.ContainsKey(link.Id))
                                {
                                    llinks.Add(link.Id, p2);
                                }
                            }
                        }

                        // Stops once n distinct links are recorded; e.g. with n 2, link A hits on
                        // its third segment and link B on its first, so the search ends after B
                        // and B is used.
                        if(llinks.Count >= i)
                        {
                            break;
                        }
                    }

                    if (llinks.Count >= i)
                    {
                        break;
                    }
                }
                // With fewer than n hits the search still succeeds; e.g. n 3 with two links hit
                // uses the second.
                foundIntersection = llinks.Count > 0;
                
                if(foundIntersection)
                {
                    pt = llinks.Values.Last();

                    if (!string.IsNullOrWhiteSpace(this.IntersectedLinkId))
                    {
                        // The recorded link id is written as text to the trimmed variable name.
                        SaRtUtils.SetVariableValue()(this.IntersectedLinkId.Trim(), llinks.Keys.Last().ToString(), this.GetParentSubassembly());

                    }
                }
                else
                {
                    // With no hit, the point sits on the ref point and the variable is cleared to
                    // an empty string, so no earlier id remains.
                    pt = refPoint.ToPoint();

                    if (!string.IsNullOrWhiteSpace(this.IntersectedLinkId))
                    {
                        SaRtUtils.SetVariableValue()(this.IntersectedLinkId.Trim(), string.Empty, this.GetParentSubassembly());
                    }
                }

            }
            else //Dynamic Inserts
            {
                // Ref point missing, or no candidates outside layout: the point just copies the
                // ref point's location.
                pt.X = refPoint.Offset;
                pt.Y = refPoint.Elevation;
            }

            pt_p0.Offset = pt.X;
            pt_p0.Elevation = pt.Y;
            // PointId and RefPoint are parsed with int.Parse, which throws on non-numeric text.
            pt_p0.Id = Int32.Parse(this.PointId);
            pt_p0.GeometryId = this.GeometryId;
            pt_p0.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
            pt_p0.SetGeom(this);
            // Exists requires both an existing ref point and a found intersection, in every mode.
            pt_p0.Exists = (RefPointExists) ? foundIntersection : false;

            Points = new ISaPointBase[] { pt_p0 };
            // Only a point is produced, so no links or shapes are returned.
            Links = null;
            Shapes = null;


            return true;
        }

        /// <summary>
        /// True if inherited method
        /// </summary>
        /// <returns></returns>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Find any configuration errors
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> FindErrors()
        {
            // Adds no checks beyond the base class.
            return base.FindErrors();
        }
    }
}
