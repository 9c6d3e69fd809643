/*
 * Provides geometry helpers: triangle normals and planes, min, max and range of numbers, reading Y
 * at a given X on a polyline, and equality comparers for points, point pairs and coordinates that
 * all use the point tolerance. It also finds a point inside a polygon with a horizontal scan line
 * and keeps the largest piece after offsetting a polygon. Triangle3d builds its Plane3d from
 * ComputeUnitNormal, so the plane follows the right-hand order of its three points.
 */
using BelviRen.Enumerations;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities.BaseGeometry
{
    #region Utils

    public static partial class Utils
    {
        /// <summary>
        /// Cross product of p0→p1 and p0→p2; its length is twice the triangle's area. For (0,0,0),
        /// (1,0,0), (0,1,0) the result is (0,0,1), and swapping p1 and p2 gives (0,0,-1).
        /// </summary>
        public static GMVector3d ComputeNormal(GMPoint3d p0, GMPoint3d p1, GMPoint3d p2)
        {
            return GMVector3d.FromPoints(p0, p1).Cross(GMVector3d.FromPoints(p0, p2));
        }

        public static GMVector3d ComputeUnitNormal(GMPoint3d p0, GMPoint3d p1, GMPoint3d p2)
        {
            var normal = ComputeNormal(p0, p1, p2);
            normal.Normalize();
            return normal;

        }

        /// <summary>
        /// An empty sequence returns (double.MaxValue, double.MinValue), with max below min. NaN
        /// entries fail both comparisons and are skipped.
        /// </summary>
        public static Tuple<double, double> MinMax(this IEnumerable<double> doubleList)
        {
            var min = double.MaxValue;
            var max = double.MinValue;

            foreach (var d in doubleList)
            {
                if (d < min) min = d;
                if (d > max) max = d;
            }

            return Tuple.Create(min, max);
        }

        public static double Range(this IEnumerable<double> doubleList)
        {
            var minMax = doubleList.MinMax();

            // Max below min happens only for input with no usable values, so the range is NaN. For
            // {3, 1, 4} the range is 3.
            var isNaN = (minMax.Item2 < minMax.Item1);
            if (isNaN) return double.NaN;
            else return minMax.Item2 - minMax.Item1;
        }

        /// <summary>
        /// Walks the segments in order and returns the Y of the first one that covers x, or NaN
        /// when none does or when there are fewer than two points.
        /// </summary>
        public static double YAtXOnPolyline(this IEnumerable<GMPoint2d> inputPoints, double x)
        {
            double resultY = double.NaN;

            var points = inputPoints.ToList();
            var num = points.Count;

            for (int count = 0; count < num - 1 && double.IsNaN(resultY); ++count)
            {
                double t;
                // A vertical segment at x yields its first point's Y, and continue ends the loop
                // because resultY is no longer NaN.
                if (MathUtils.FuzzyEquals(points[count].X, points[count + 1].X))
                    if (MathUtils.FuzzyEquals(x, points[count].X))
                    {
                        resultY = points[count].Y;
                        continue;
                    }

                // Only segments whose X grows from the first point to the next, with x between
                // them within the tolerance, are used; a segment running toward smaller X does not
                // match here.
                if ((x - points[count].X) > -GMPoint2d.PointEqualTol)
                    if ((x - points[count + 1].X) < GMPoint2d.PointEqualTol)
                    {
                        // Linear interpolation; for (0,0) to (10,5) and x = 4, t = 0.4 and Y = 2.
                        t = (x - points[count].X) / (points[count + 1].X - points[count].X);

                        resultY = points[count].Y + t * (points[count + 1].Y - points[count].Y);
                    }
            }

            return resultY;
        }

        /// <summary>
        /// Treats two-point arrays as undirected segments: {a,b} equals {b,a}. Both arrays need at
        /// least two points.
        /// </summary>
        public class GMPoint2dPairComparer : IEqualityComparer<GMPoint2d[]>
        {
            Utils.GMPoint2dComparer comp = new GMPoint2dComparer();

            public bool Equals(GMPoint2d[] pp1, GMPoint2d[] pp2)
            {
                var eq1 = comp.Equals(pp1[0], pp2[0]);
                var eq2 = comp.Equals(pp1[1], pp2[1]);

                // If the points do not match in order, they are compared crosswise.
                if (!(eq1 && eq2))
                {
                    eq1 = comp.Equals(pp1[0], pp2[1]);
                    eq2 = comp.Equals(pp1[1], pp2[0]);
                }

                return eq1 && eq2;
            }

            public int GetHashCode(GMPoint2d[] pp)
            {
                // XOR is symmetric, so a reversed pair gets the same hash, in line with Equals.
                return comp.GetHashCode(pp[0]) ^ comp.GetHashCode(pp[1]);
            }
        }

        public class GMPoint2dComparer : IEqualityComparer<GMPoint2d>
        {
            public bool Equals(GMPoint2d p1, GMPoint2d p2)
            {
                var isEqual = p1.EqualPoint(p2);
                return isEqual;
            }

            /// <summary>
            /// Hashes the grid cell a point falls in, with cells 100 times PointEqualTol wide, so
            /// points in the same cell share a hash.
            /// </summary>
            public int GetHashCode(GMPoint2d p)
            {
                int hash = 17;

                hash = hash * 23 + Math.Truncate(p.X / (GMPoint2d.PointEqualTol * 100)).GetHashCode();
                hash = hash * 23 + Math.Truncate(p.Y / (GMPoint2d.PointEqualTol * 100)).GetHashCode();

                return hash;
            }
        }

        public class GMCoordinateComparer : IEqualityComparer<double>
        {
            private double _tol = GMPoint2d.PointEqualTol;

            public GMCoordinateComparer()
            {
                _tol = GMPoint2d.PointEqualTol;
            }

            public bool Equals(double a, double b)
            {
                // Two values are equal when FuzzyEquals accepts them at the point tolerance.
                return MathUtils.FuzzyEquals(a, b, _tol);
            }

            public int GetHashCode(double d)
            {
                // Fuzzy equality is not transitive, so only a constant hash is consistent with it.
                return 0;
            }
        }

        /// <summary>
        /// A point strictly inside the polygon: the middle of the widest inside stretch of a
        /// horizontal line halfway between two vertex levels near the middle. NullPoint for a
        /// polygon with no height. The orientation does not change the point.
        /// </summary>
        public static GMPoint2d CalculatePolygonInsidePoint(GMPoint2d[] points, bool isCounterClockwise)
        {
            // Distinct sorted Y values; the scan line is placed halfway between two adjacent
            // levels, so no vertex lies on it and horizontal edges never cross it.
            var levels = points.Select(p => p.Y).Distinct().OrderBy(y => y).ToList();
            if (levels.Count < 2)
                return GMPoint2d.NullPoint;
            // Picks the lower of the two middle levels; with 5 levels k = 2, so the line lies
            // between levels 2 and 3.
            int k = (levels.Count - 1) / 2;
            double y = (levels[k] + levels[k + 1]) / 2.0;

            var crossings = new List<double>();
            // Visits each edge from points[j] to points[i], starting with the closing edge from
            // the last point to the first.
            for (int i = 0, j = points.Length - 1; i < points.Length; j = i++)
            {
                GMPoint2d a = points[j], b = points[i];
                // The edge straddles the line when its ends lie on opposite sides; the X where it
                // crosses is then found by interpolation.
                if ((a.Y < y) != (b.Y < y))
                    crossings.Add(a.X + (y - a.Y) * (b.X - a.X) / (b.Y - a.Y));
            }
            crossings.Sort();
            GMPoint2d best = GMPoint2d.NullPoint;
            double widest = 0;
            // After sorting, crossings 0–1, 2–3 and so on bound the stretches inside the polygon.
            // For the square (0,0), (4,0), (4,2), (0,2) the line is y = 1, the crossings are 0 and
            // 4, and the point is (2,1).
            for (int i = 0; i + 1 < crossings.Count; i += 2)
            {
                if (crossings[i + 1] - crossings[i] > widest)
                {
                    widest = crossings[i + 1] - crossings[i];
                    best = new GMPoint2d((crossings[i] + crossings[i + 1]) / 2.0, y);
                }
            }
            return best;
        }

        /// <summary>
        /// The polygon grown by distance (shrunk when it is negative), whatever its orientation;
        /// where the result splits, the largest piece. Empty when nothing is left.
        /// </summary>
        public static IEnumerable<GMPoint2d> CalculatePolygonOffset(IEnumerable<GMPoint2d> points, double distance)
        {
            var pieces = new BelviRen.GsaGeometry.Links.GMPolygon(points).Offset(distance).ToList();
            if (pieces.Count == 0)
                return new List<GMPoint2d>();
            // Returns the points of the piece with the largest absolute area, so orientation does
            // not affect the choice.
            return pieces.OrderByDescending(p => Math.Abs(p.Area)).First().Points;
        }
    }

    public struct Triangle3d
    {
        /// <summary>
        /// Plane is computed only by the constructor; assigning P later leaves Plane as it was.
        /// </summary>
        public GMPoint3d[] P { get; set; }
        public Plane3d Plane { get; set; }

        public Triangle3d(GMPoint3d p0, GMPoint3d p1, GMPoint3d p2)
            : this()
        {
            P = new GMPoint3d[] { p0, p1, p2 };
            ComputePlane();
        }

        private void ComputePlane()
        {
            var unitNorm = Utils.ComputeUnitNormal(P[0], P[1], P[2]);
            // Plane in the form n·p + d = 0 with d = -n·P0; for a triangle lying in z = 5 with
            // normal (0,0,1), d is -5.
            Plane = new Plane3d(unitNorm, -unitNorm.Dot(P[0].ToGMVector3d()));
        }
    }

    public struct Plane3d
    {
        public GMVector3d Normal { get; set; }
        public double OriginDistance { get; set; }

        public Plane3d(GMVector3d normal, double originDistance)
            : this()
        {
            Normal = normal;
            OriginDistance = originDistance;
        }

        /// <summary>
        /// Marker for no plane: a null normal and a NaN offset.
        /// </summary>
        public static readonly Plane3d NullPlane = new Plane3d(GMVector3d.NullVector, double.NaN);
    }

    #endregion Utils
}
