/*
 * Extension helpers for links, treated as polylines of (offset, elevation) points. They
 * interpolate an elevation at an offset, pick the link whose offset range holds a value, and test
 * whether a point lies on a link or segment within a fixed tolerance. MakePath walks connected
 * links depth-first, using GetPartialPath on the final link, to build a chain of step vectors.
 * ConvertPathToGeomComponents turns such a vector chain into numbered delta components plus one
 * multi-point link in a GsaGeometryList. OffsetPathParallel rebuilds absolute points from the
 * vectors and shifts them sideways through OffsetIncreasingXOrderedPolyline, which uses Clipper
 * for three or more points.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen.Utilities;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Clipper;
using BelviRen.Utilities.Geometry;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.GsaGeometry;

namespace BelviRen.GsaGeometry.Links
{
    /// <summary>
    /// Stateless extension methods; the only shared value is the read-only coordinate tolerance
    /// declared further down.
    /// </summary>
    internal static class LinkUtilities
    {
        #region elevation methods

        /// <summary>
        /// return the elevation of a location given the horizontal location 
        /// </summary>
        /// <param name="offset"></param>
        /// <returns></returns>
        public static double GetElevAtOffset(this ISaLinkBase link, double offset)
        {
            // NaN is the "not found" result: it is returned for a NaN offset, a null link, an
            // offset outside the link's P0..P1 offset range, or when no segment brackets the
            // offset.
            double elev = Double.NaN;
            if (!Double.IsNaN(offset) && link.IsNotNull() &&  _IsOnLink(offset, link) )
            {
                var pts = link.GetAllPoints();

                for (int i = 0; i < pts.Count() - 1; i++)
                {
                    var pt0 = pts.ElementAt(i).ToPoint();
                    var pt1 = pts.ElementAt(i+1).ToPoint();

                    // Only segments whose X runs upward can bracket the offset, and the first
                    // bracketing segment wins because of the NaN check and break below.
                    if ((pt0.X <= offset) && (offset <= pt1.X))
                    {
                        var v = pt1 - pt0;
                        v.Normalize();
                        var dist = (offset-pt0.X);
                        // A zero X component means a vertical segment, where the slope is
                        // undefined, so the mean of its two elevations is used instead.
                        if (v.X == 0)
                            elev = 0.5 * (pt0.Y + pt1.Y);
                        else
                        {
                            // Normalizing does not change the ratio v.Y / v.X, so this is plain
                            // linear interpolation: for (0,10) to (10,20) at offset 4, 10 + 4 * 1
                            // = 14.
                            elev = pt0.Y + dist * v.Y / v.X;
                        }
                    }
                    if (!Double.IsNaN(elev))
                        break;
                }
            }
            return elev;
        }

        #endregion elevation methods

        /// <summary>
        /// The range is inclusive at both ends and assumes P0.Offset &lt;= P1.Offset, so a link
        /// stored the other way round never matches; any exception while reading the ends is
        /// reported as false.
        /// </summary>
        private static bool _IsOnLink(this double offset, ISaLinkBase link)
        {
            try
            {
                return link.P0.Offset <= offset && offset <= link.P1.Offset;

            }
            catch (Exception e)
            {
                return false;
            }
        }

        public static ISaLinkBase GetLinkAtOffset(this IEnumerable<ISaLinkBase> links, double offset)
        {
            try
            {
                // Links are checked in sequence order, so at an offset shared by two adjoining
                // links the earlier one is returned; an exception during the scan yields null.
                return links.FirstOrDefault(l => _IsOnLink(offset, l));
            }
            catch (Exception e)
            {
                return null;
            }
        }

        public static bool IsOnLink(this ISaPointBase pt, SaLinkBase link)
        {
            // Matching an end id short-circuits the geometric test, so an end point counts as on
            // the link even when its coordinates drift beyond the tolerance.
            if (pt.Id == link.P0.Id || pt.Id == link.P1.Id)
                return true;
            else
                return pt.ToPoint().IsOnLink(link);
        }

        public static bool IsOnLink(this Point pt, SaLinkBase link)
        {
            bool onlink = false;
            // A link with fewer than two points has no segments, so the result stays false.
            var linkPts = link.GetAllPoints().Select(p => p.ToPoint());
            for (int i = 0; i < linkPts.Count() - 1; i++)
            {
                onlink = pt.IsOnSegment(linkPts.ElementAt(i), linkPts.ElementAt(i + 1));
                if (onlink)
                    break;
            }
            return onlink;
        }

        /// <summary>
        /// The distance test uses a tolerance, but so does the direction test, so the allowed
        /// sideways drift grows with distance from startPt.
        /// </summary>
        public static bool IsOnSegment(this Point testPt, Point startPt, Point endPt)
        {
            bool isOn = false;

            Vector v0 = testPt - startPt;
            Vector v1 = endPt - startPt;

            // A point within the tolerance of startPt is accepted even when the segment has zero
            // length.
            if (v0.Length.FuzzyEquals(0))
            {
                isOn = true;
            }
            else if (v0.Length.FuzzyLessThan(v1.Length))
            {
                // Example: from (0,0) to (10,0), the point (5,0) has unit direction (1,0) and is
                // on the segment, while (5,0.001) gives a Y component near 2e-4, beyond the
                // tolerance, so it is off; a point past endPt fails the length test.
                Vector v0Norm = v0;
                v0Norm.Normalize();
                Vector v1Norm = v1;
                v1Norm.Normalize();

                isOn = v0Norm.IsCoincident(v1Norm);
            }

            return isOn;
        }

        /// <summary>
        /// Compares components one by one, so a vector that is merely parallel but longer does not
        /// count; callers pass unit vectors.
        /// </summary>
        public static bool IsCoincident(this Vector v0, Vector v1, double tolerance)
        {
            return v0.X.FuzzyEquals(v1.X, tolerance) && v0.Y.FuzzyEquals(v1.Y, tolerance);
        }

        public static bool IsCoincident(this Vector v0, Vector v1)
        {
            return v0.X.FuzzyEquals(v1.X) && v0.Y.FuzzyEquals(v1.Y);
        }


        public static bool FuzzyEquals(this double a, double b, double tolerance)
        {
            return Math.Abs(a - b) <= tolerance;
        }

        public static bool FuzzyEquals(this double a, double b)
        {
            // The default tolerance is the shared _PointCoordCheckTolerance, an absolute value
            // that does not scale with coordinate size.
            return FuzzyEquals(a, b, _PointCoordCheckTolerance);
        }

        public static bool FuzzyLessThan(this double a, double b)
        {
            // Means "less than or about equal"; FuzzyGreaterThan below is its mirror.
            return a < b || a.FuzzyEquals(b);
        }

        public static bool FuzzyGreaterThan(this double a, double b)
        {
            return a > b || a.FuzzyEquals(b);
        }


        /// <summary>
        /// 10e-6 equals 1e-5; the same value serves as a distance for points and as a per-component
        /// bound for unit vectors.
        /// </summary>
        private static readonly double _PointCoordCheckTolerance = 10e-6;

        public static bool IsCoLocated(this Point pt0, Point pt1)
        {
            double length = (pt1 - pt0).Length;
            // The comparison is strict, so points exactly one tolerance apart are not co-located,
            // whereas FuzzyEquals would accept them.
            return Math.Abs(length) < _PointCoordCheckTolerance;
        }

        /// <summary>
        /// Returns the step vectors from startPt to endPt along the link's points, taking in the
        /// vertices in between, in walking order.
        /// </summary>
        public static IEnumerable<Vector> GetPartialPath(Point startPt, Point endPt, IEnumerable<Point> LinkPoints)
        {
            var path = new List<Vector>();

            int iSeg0 = -1;
            int iSeg1 = -1;

            for (int i = 0; i < LinkPoints.Count() - 1; i++)
            {
                // A hit overwrites the segment index and the loop breaks only once the other index
                // is already set, so a point on a shared vertex may be assigned the later of its
                // two segments.
                if (IsOnSegment(startPt, LinkPoints.ElementAt(i), LinkPoints.ElementAt(i + 1)))
                {
                    iSeg0 = i;
                    if (iSeg1 >= 0)
                        break;
                }

                if (IsOnSegment(endPt, LinkPoints.ElementAt(i), LinkPoints.ElementAt(i + 1)))
                {
                    iSeg1 = i;

                    if (iSeg0 >= 0)
                        break;
                }
            }

            var pts = new List<Point>();
            // When both points lie on the same segment the path is one straight step; this branch
            // is also taken when neither point was found, since both indices stay -1.
            if (iSeg0 == iSeg1)
            {
                pts.Add(startPt);
                pts.Add(endPt);
            }
            else if (iSeg0 < iSeg1)
            {
                pts.Add(startPt);
                // Forward walk: with points A,B,C,D and start on segment 0 (AB) and end on segment
                // 2 (CD), this adds B and C, giving start, B, C, end.
                for (int i = iSeg0 + 1; i <= iSeg1; i++)
                {
                    pts.Add(LinkPoints.ElementAt(i));
                }
                pts.Add(endPt);
            }
            else
            {
                // iSeg0 > iSeg1 
                pts.Add(startPt);
                // Backward walk: start on segment 2 and end on segment 0 adds index 2 (C) then
                // index 1 (B), giving start, C, B, end.
                for (int i = iSeg0; i > iSeg1; i--)
                {
                    pts.Add(LinkPoints.ElementAt(i));
                }
                pts.Add(endPt);
            }

            // Consecutive differences turn the point list into step vectors; summed from startPt
            // they land on endPt.
            for (int i = 1; i < pts.Count; i++)
            {
                path.Add(pts[i] - pts[i - 1]);
            }

            return path;
        }

        /// <summary>
        /// MakePath does a depth-first search through the links whose ends touch startPt, and
        /// appends the vectors of each link it walks to Path. When a branch fails, Path is rolled
        /// back to the snapshot taken before that link. The search finishes on the link with
        /// EndLinkId, where only the part up to endPt is added. The loop stops at the first
        /// success, so only one route is appended.
        /// </summary>
        public static bool MakePath(Point startPt, Point endPt, int EndLinkId, IEnumerable<SaLinkBase> LinksRemaining, List<Vector> Path)
        {
            bool success = false;

            foreach (var link in LinksRemaining)
            {
                if (IsCoLocated(startPt, link.P0.ToPoint()) || IsCoLocated(startPt, link.P1.ToPoint()))
                {
                    if (link.Id == EndLinkId)
                    {
                        success = true;
                        Path.AddRange(GetPartialPath(startPt, endPt, link.GetAllPoints().Select(p => p.ToPoint()).ToArray()));
                        break;
                    }

                    // Starting at P1 means the link is walked toward P0, and the flag tells
                    // ToVector2Ds which way to emit the vectors.
                    bool fwdOnLink = IsCoLocated(startPt, link.P1.ToPoint());
                    var pathbefore = Path.ToArray();

                    var pathLink = link.ToVector2Ds(fwdOnLink);
                    Path.AddRange(pathLink);

                    var newStartPt = fwdOnLink ? link.P0.ToPoint() : link.P1.ToPoint();

                    // The current link is excluded from the recursion, so no link is used twice
                    // along one branch, which keeps the search from cycling.
                    bool hasPath = MakePath(newStartPt, endPt, EndLinkId, LinksRemaining.Except(new SaLinkBase[] { link }).ToArray(), Path);

                    if (hasPath)
                    {
                        success = true;
                        break;
                    }
                    else
                    {
                        // Restoring the snapshot discards the vectors added by a failed branch
                        // before the next candidate link is tried.
                        Path.Clear();
                        Path.AddRange(pathbefore);
                    }
                }
            }
            return success;
        }

        /// <summary>
        /// Each vector becomes one DeltaElevationDeltaOffset whose point is numbered from
        /// pointId_Seed and referenced to the previous point (point 1 for the first); with three
        /// vectors, no origin offset and default seeds, the points are 2, 3, 4 with references 1,
        /// 2, 3 and geometry ids 2, 3, 4.
        /// </summary>
        public static GsaGeometryList ConvertPathToGeomComponents(this IEnumerable<Vector> path,
          Vector originOffset, double station,
          int geomid_seed = 2, int linkid_seed = 1, int pointId_Seed = 2, String code = "")
        {
            var destcode = code.IsNullOrWhitespace();

            var pathstr = (path.ToArray()).SerializeToString(false);

            var gsalist = new GsaGeometryList();

            // delta elements
            try
            {

                // need to set the starting point 
                if (originOffset.Length > 0)
                {
                    // A nonzero origin offset is put in front as an extra first step, so the first
                    // real point is placed relative to it.
                    path = (new Vector[] { originOffset }).Concat(path).ToArray();
                    // The list's first item is removed when an origin offset is prepended.
                    gsalist.GetItemsSource().RemoveAt(0);

                }
            }
            catch (Exception e)
            {
                throw;
            }

            int refpoint = 1;
            // With no origin offset the link starts at reference point 1; otherwise it starts at
            // the first generated point, which is the end of the origin step.
            int StartPointId = originOffset.Length == 0 ? 1 : pointId_Seed;


            foreach (var p in path)
            {
              var component  = new DeltaElevationDeltaOffset();
              gsalist.AddItem(component);

              component.GeometryId = geomid_seed; ;
              geomid_seed++;
              component.PointId = pointId_Seed.ToString();
              component.RefPoint = refpoint.ToString();
              // Each component becomes the reference for the next, chaining the deltas.
              refpoint = pointId_Seed;
              pointId_Seed++;

              component.DeltaOffset = p.X.ToString();
              component.DeltaElev = p.Y.ToString();


            }

            // The link is built only when the list holds at least two items; it takes the next
            // geometry id after the last component (5 in the example above).
            if (gsalist.Items.HasNOrMoreItems(2))
            {
                var mpLink = new MultiPointLink();
                gsalist.AddItem(mpLink);

                mpLink.GeometryId = geomid_seed;
                mpLink.LinkCodes = code;
                mpLink.LinkId = linkid_seed.ToString();

                List<int> pointIDs = new List<int>();
                // After the loop pointId_Seed is one past the last id, so the ids run from 1 to
                // the last generated point; in the example they are 1 to 4, the end is 4 and the
                // mid points are "2,3".
                for (int i = 1; i < pointId_Seed; i++)
                {
                    pointIDs.Add(i);
                }
                mpLink.StartPointId = StartPointId.ToString();
                mpLink.EndPointId = pointIDs.Last().ToString();
                if (pointIDs.HasNOrMoreItems(3))
                {
                    // Mid points are the ids strictly between the start and end ids.
                    var midIDs = pointIDs.Where(pid => pid > StartPointId && pid < pointIDs.Last()).Take(pointIDs.Count - 2).ToArray();
                    mpLink.MidPointIds = (midIDs).AsDelimited(",");
                }

            }
            var gsaliststr = gsalist.SerializeToString(true);



            return gsalist;
        }

        public static IEnumerable<Point> OffsetPathParallel(this IEnumerable<Vector> path, Point startPoint, double distance)
        {
            // Returns null for a NaN distance or an empty path; an empty array is returned when
            // offsetting yields no points.
            if (Double.IsNaN(distance) || path.IsEmpty())
                return null;

            var numVecs = path.Count();

            var allpts = new List<GMPoint2d>();

            allpts.Add(new GMPoint2d(startPoint));

            // Absolute points are rebuilt by accumulating the step vectors from startPoint.
            var pt = startPoint;
            for (int i = 0; i < numVecs; i++)
            {
                pt += path.ElementAt(i);
                allpts.Add(new GMPoint2d(pt));
            }

            bool isIncreasing = false;
            IEnumerable<GMPoint2d> offsetPts;

            // A path of exactly two points that coincide (one zero step) has nothing to offset and
            // yields null.
            if (allpts.HasNItems(2))
            {
                var g0 = allpts.First();
                if (g0.EqualPoint(allpts.Last()))
                {
                    return null;
                }
            }

            var g = allpts[allpts.Count-1];
            // The flag is set when the path ends at a smaller X than it starts, that is, when it
            // runs toward decreasing X.
            isIncreasing = (g.X < allpts.First().X);

            // The offset routine expects points ordered by increasing X. Reversing the polyline
            // moves the right-hand side to the left, so the sign of the distance is flipped to
            // keep the same side.
            if (isIncreasing)
            {
                // reverse the offset since we are reversing the polyline
                allpts.Reverse();
                distance *= -1;
            }

            offsetPts = allpts.OffsetIncreasingXOrderedPolyline(distance);

            // now need to check the ordering
            if (offsetPts.HasItems())
            {
                // The result is put back in the direction of the input: for a reversed path the
                // last X must not exceed the first, otherwise it must not be smaller.
                if (isIncreasing)
                {
                    var p0 = offsetPts.Last();
                    if (p0.X > offsetPts.First().X)
                    {
                        offsetPts = offsetPts.Reverse();
                    }
                }
                else
                {
                    var p0 = offsetPts.Last();
                    if (p0.X < offsetPts.First().X)
                    {
                        offsetPts = offsetPts.Reverse();
                    }
                }
            }

            if (!offsetPts.IsNullOrEmpty())
                return offsetPts.Select(gp => new Point(gp.X, gp.Y)).ToArray();
            return new Point[0];
        }


        /// <summary>
        /// Merges each vector into the previous output vector when its direction matches, or
        /// opposes, the direction of the vector just before it, so collinear runs shrink to one
        /// step.
        /// </summary>
        public static IEnumerable<Vector> FilterPath(this IEnumerable<Vector> path)
        {
            var __path = new List<Vector>();
            Vector emptyvector = new Vector(Double.NaN, Double.NaN);
            // The NaN starting direction only matters before the first vector, which is always
            // kept as it is.
            bool isFirst = true;
            foreach (var p in path)
            {
                var p_tohat = p;
                p_tohat.Normalize();
                if (isFirst)
                {
                    __path.Add(p);
                    isFirst = false;
                }
                else if (p_tohat.FuzzyEquals(emptyvector, 1e-8) || p_tohat.FuzzyEquals(-1 * (emptyvector), 1e-8))
                {
                    // Adding opposite vectors shortens or flips the stored step rather than adding
                    // one, so back-tracking collapses too.
                    __path[__path.Count - 1] = __path.Last() + p;
                }
                else
                {
                    __path.Add(p);
                }

                // The direction compared next is the latest input vector's, not the merged
                // vector's.
                emptyvector = p_tohat;
            }
            return __path;
        }

        public static bool ValidateLinkCodes(this String linkCodes, String TargetCodes)
        {
            // basic check of the codes
            bool valid = false;
            // Both lists are split on commas and trimmed; the result is true when any link code
            // appears among the targets, e.g. "A, B" against "B,C" is true. An empty entry on both
            // sides, such as "" against "A,", also matches.
            var targets = TargetCodes.Split(",".ToCharArray()).Select(s => s.Trim()).ToList();
            var codes = linkCodes.Split(",".ToCharArray()).Select(s => s.Trim()).ToArray();

            if (targets.Count > 0 && codes.Count() > 0)
            {
                foreach (var code in codes)
                {
                    if (targets.Contains(code))
                    {
                        valid = true;
                        break;
                    }
                }
            }

            return valid;
        }

        /// <summary>
        /// Passes only the magnitude of delta to Clipper, without the ClipperPrecision scaling used
        /// below, with a fixed limit of 10.
        /// </summary>
        private static List<List<IntPoint>> OffsetPolylines(List<IEnumerable<GMPoint2d>> polyPointLists, double delta)
        {
            var clipperPaths = ClipperEx.ToClipperPolygons(polyPointLists);
            var otherGons = Clipper.OffsetPolyLines(clipperPaths, Math.Abs(delta), JoinType.jtMiter, EndType.etButt, 10);

            return otherGons;

        }

        public static IEnumerable<GMPoint2d> OffsetIncreasingXOrderedPolyline(this IEnumerable<GMPoint2d> inputPoints, double offsetDist)
        {

            List<GMPoint2d> pts = new List<GMPoint2d>();

            // A zero offset returns a copy of the input; one point or none gives an empty result.
            if (offsetDist == 0)
            {
                pts.AddRange(inputPoints);
            }
            else
            {
                var cnt = inputPoints.Count();
                if (cnt > 1)
                {
                    var _srcpts = inputPoints.ToList();
                    if (cnt == 2)
                    {
                        var g0 = _srcpts.First();
                        Point p0 = new Point(g0.X, g0.Y);
                        var g1 = _srcpts.Last();
                        Point p1 = new Point(g1.X, g1.Y);

                        var dir = p1 - p0;

                        // The normal (-dy, dx) is scaled by -offsetDist, so a positive offset
                        // moves to the right of the direction of travel: (0,0) to (10,0) with
                        // offset 2 gives (0,-2) and (10,-2).
                        var _n = new Vector(-dir.Y, dir.X);
                        _n.Normalize();
                        _n *= offsetDist * -1;

                        var p0_o = p0 + _n;
                        var p1_o = p1 + _n;

                        pts.Add(new GMPoint2d(p0_o.X, p0_o.Y));
                        pts.Add(new GMPoint2d(p1_o.X, p1_o.Y));


                    }
                    else
                    {
                        // For three or more points Clipper offsets the open polyline with butt
                        // ends and miter joins; the first returned outline, a closed ring around
                        // the polyline, is then split into its two sides.
                        List<List<IntPoint>> clipperPaths = new List<List<IntPoint>>() { _srcpts.ToClipperPolygon() };
                        // Clipper works in scaled integer coordinates, so the distance is scaled
                        // by ClipperPrecision and its sign is dropped; the side is chosen later.
                        var delta = Math.Abs(offsetDist) * ClipperEx.ClipperPrecision;
                        var otherGons = Clipper.OffsetPolyLines(clipperPaths, delta, JoinType.jtMiter, EndType.etButt, ClipperEx.ClipperPolylineOffsetLimit);

                        if (otherGons.HasItems())
                        {

                            var offsetpts = otherGons[0].ConvertToGMPoint2dList(false, false).ToList();

                            var index0 = -1;
                            var index1 = -1;

                            var pt0 = _srcpts.First();
                            var pt1 = _srcpts.Second();
                            var pt00 = _srcpts.Last();
                            var pt01 = _srcpts.SecondToLast();

                            var dir0 = new GMVector2d(pt1.X - pt0.X, pt1.Y - pt0.Y);
                            var dir1 = new GMVector2d(pt00.X - pt01.X, pt00.Y - pt01.Y);

                            var p0_0 = new Point(pt0.X, pt0.Y);
                            var p0_1 = new Point(pt1.X, pt1.Y);

                            var a = p0_1 - p0_0;

                            Point p11_0 = new Point(pt00.X, pt00.Y);
                            Point p11_1 = new Point(pt01.X, pt01.Y);
                            var b = p11_0 - p11_1;


                            // index0 is the first outline edge whose intersection with the line of
                            // the first source segment lies on both, and index1 is the same for
                            // the last source segment; these edges mark where the ring turns
                            // around the two ends.
                            for (int i = 0; i < offsetpts.Count(); i++)
                            {
                                var gpt0 = offsetpts.ElementAt(i);
                                var gpt1 = i == offsetpts.Count() - 1 ? offsetpts.ElementAt(0) : offsetpts.ElementAt(i + 1);

                                Point sgpt0 = new Point(gpt0.X, gpt0.Y);
                                Point sgpt1 = new Point(gpt1.X, gpt1.Y);

                                var suppdir = sgpt1 - sgpt0;
                                Point suppIntPt0;

                                if (index0 == -1 &&
                                    GsaGeometryHelper.IntersectLines(p0_0, sgpt0, a, suppdir, out suppIntPt0) &&
                                    suppIntPt0.IsOnSegment(p0_0, p0_1) &&
                                    suppIntPt0.IsOnSegment(sgpt0, sgpt1)
                                    )
                                {
                                    index0 = i;

                                }
                                if (index1 == -1 &&
                                    GsaGeometryHelper.IntersectLines(p11_1, sgpt0, b, suppdir, out suppIntPt0) &&
                                    suppIntPt0.IsOnSegment(p11_1, p11_0) &&
                                    suppIntPt0.IsOnSegment(sgpt0, sgpt1))
                                {
                                    index1 = i;
                                }

                                if (index0 >= 0 && index1 >= 0)
                                {
                                    break;
                                }
                            }

                            var retryInterference = index0 == -1;
                            var retryInterferenceEnd = index1 == -1;

                            // When an end edge is not found, the search is repeated with the
                            // segment direction scaled by -2·|offsetDist|, and here the first hit
                            // is taken.
                            if (retryInterference)
                            {
                                var otherDir = -2 * Math.Abs(offsetDist) * a;

                                for (int i = 0; i < offsetpts.Count(); i++)
                                {
                                    var gpt0 = offsetpts.ElementAt(i);
                                    var gpt1 = i == offsetpts.Count() - 1 ? offsetpts.ElementAt(0) : offsetpts.ElementAt(i + 1);

                                    Point sgpt0 = new Point(gpt0.X, gpt0.Y);
                                    Point sgpt1 = new Point(gpt1.X, gpt1.Y);

                                    var suppdir = sgpt1 - sgpt0;
                                    Point suppIntPt0;

                                    if (GsaGeometryHelper.IntersectLines(p0_0, sgpt0, otherDir, suppdir, out suppIntPt0) && suppIntPt0.IsOnSegment(p0_0, p0_1) && suppIntPt0.IsOnSegment(sgpt0, sgpt1))
                                    {
                                        index0 = i;
                                        break;
                                    }
                                }
                            }
                            if (retryInterferenceEnd)
                            {
                                var otherDir = -2 * Math.Abs(offsetDist) * b;

                                for (int i = 0; i < offsetpts.Count(); i++)
                                {
                                    var gpt0 = offsetpts.ElementAt(i);
                                    var gpt1 = i == offsetpts.Count() - 1 ? offsetpts.ElementAt(0) : offsetpts.ElementAt(i + 1);

                                    Point sgpt0 = new Point(gpt0.X, gpt0.Y);
                                    Point sgpt1 = new Point(gpt1.X, gpt1.Y);

                                    var suppdir = sgpt1 - sgpt0;
                                    Point suppIntPt0;

                                    if (GsaGeometryHelper.IntersectLines(p11_1, sgpt0, otherDir, suppdir, out suppIntPt0) && suppIntPt0.IsOnSegment(p11_1, p11_0) && suppIntPt0.IsOnSegment(sgpt0, sgpt1))
                                    {
                                        index1 = i;
                                        break;
                                    }
                                }
                            }

                            // The ring can be split only when both edges were found and differ;
                            // otherwise the result is empty.
                            if (index0 >= 0 && index1 >= 0 && (index0 != index1))
                            {
                                List<GMPoint2d> pt0to1 = new List<GMPoint2d>();
                                List<GMPoint2d> pt1to0 = new List<GMPoint2d>();

                                // Split example: for a ring of 8 points with index0 = 5 and index1
                                // = 1, pt0to1 is 6, 7, 0, 1 (wrapping) and pt1to0 is 2 to 5.
                                if (index1 < index0)
                                {
                                    for (int i = index0+1; i < offsetpts.Count(); i++)
                                    {
                                        pt0to1.Add(offsetpts.ElementAt(i));
                                    }
                                    for (int i = 0; i <= index1; i++)
                                    {
                                        pt0to1.Add(offsetpts.ElementAt(i));
                                    }
                                    for (int i = index1 + 1; i <= index0; i++)
                                    {
                                        pt1to0.Add(offsetpts.ElementAt(i));
                                    }

                                }
                                else
                                {
                                    // Split example: with index0 = 1 and index1 = 5, pt0to1 is 2
                                    // to 5 and pt1to0 is 6, 7, 0, 1.
                                    for (int i = index0 + 1; i <= index1; i++)
                                    {
                                        pt0to1.Add(offsetpts.ElementAt(i));
                                    }
                                    for (int i = index1+1; i < offsetpts.Count(); i++)
                                    {
                                        pt1to0.Add(offsetpts.ElementAt(i));
                                    }
                                    for (int i = 0; i <= index0; i++)
                                    {
                                        pt1to0.Add(offsetpts.ElementAt(i));
                                    }
                                }


                                var threeshold = .9;

                                // Chain ends lying within 0.9·|offsetDist| of the source
                                // polyline's first or last point are dropped, removing points that
                                // belong to the end rather than to a side.
                                var tol = threeshold * Math.Abs(offsetDist);

                                var gpp = pt0to1.First();
                                if (gpp.DistanceTo(_srcpts.First()) < tol)
                                {
                                    pt0to1.RemoveAt(0);
                                }

                                gpp = pt0to1.Last();
                                if (gpp.DistanceTo(_srcpts.Last()) < tol)
                                {
                                    pt0to1.RemoveAt(pt0to1.Count-1);
                                }

                                gpp = pt1to0.First();
                                if (gpp.DistanceTo(_srcpts.Last()) < tol)
                                {
                                    pt1to0.RemoveAt(0);
                                }

                                gpp = pt1to0.Last();
                                if (gpp.DistanceTo(_srcpts.First()) < tol)
                                {
                                    pt1to0.RemoveAt(pt1to0.Count - 1);
                                }

                                List<GMPoint2d> pt_neg = new List<GMPoint2d>();
                                List<GMPoint2d> pt_pos = new List<GMPoint2d>();

                                var gpp0 = pt0to1.First();
                                // The chain whose first point lies to the right of the first
                                // source segment is taken as the positive side, which matches the
                                // two-point case.
                                if (gpp0.GetOrientaionWRTLine(new GMPoint2d[] { _srcpts[0], _srcpts[1] }) == PointLineRelationship.RightOf)
                                {
                                    pt_pos = pt0to1;
                                    pt_neg = pt1to0;
                                }
                                else
                                {
                                    pt_pos = pt1to0;
                                    pt_neg = pt0to1;
                                }

                                // A positive offset returns the right-hand chain as it is.
                                if (offsetDist > 0 && pt_pos.HasItems())
                                {
                                    pts.AddRange(pt_pos);
                                    
                                }
                                else
                                {
                                    // A negative offset returns the other chain reversed; if the
                                    // chosen chain is empty, nothing is added and the result is
                                    // empty.
                                    if (offsetDist < 0 && pt_neg.HasItems())
                                    {
                                    pt_neg.Reverse();
                                    pts.AddRange(pt_neg);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return pts;
        }

    }
}
