using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// Intersects two segments, P1-P2 and P3-P4. Ends that touch (within GMPoint2d.PointEqualTol)
    /// count as an intersection; collinear segments that share more than a point overlap.
    /// </summary>
    public class GMLineIntersection2d
    {
        public enum IntersectionType { None, IntersectingLines, OverlappingLines }

        /// <summary>Where a segment end lies against the other segment, when the two are collinear.</summary>
        public enum PointLineClassification { Outside, AtEnd, Between }

        private readonly GMPoint2d[] pts;
        private GMPoint2d intersectionPoint = GMPoint2d.NullPoint;

        public GMLineIntersection2d(double x1, double y1, double x2, double y2, double x3, double y3, double x4, double y4)
            : this(new[] { new GMPoint2d(x1, y1), new GMPoint2d(x2, y2), new GMPoint2d(x3, y3), new GMPoint2d(x4, y4) })
        {
        }

        public GMLineIntersection2d(IEnumerable<GMPoint2d> fourPoints)
        {
            pts = fourPoints.Take(4).ToArray();
        }

        public IntersectionType Compute()
        {
            intersectionPoint = GMPoint2d.NullPoint;
            GMVector2d r = pts[1] - pts[0];
            GMVector2d s = pts[3] - pts[2];
            GMVector2d qp = pts[2] - pts[0];
            double denom = Cross(r, s);
            double tol = GMPoint2d.PointEqualTol;

            if (Math.Abs(denom) <= tol * Math.Max(r.Length * s.Length, 1.0) * tol)
            {
                // parallel: overlapping only when collinear and sharing more than an end point
                if (Math.Abs(Cross(qp, r)) > tol * Math.Max(r.Length, 1.0))
                    return IntersectionType.None;
                PointLineClassification[] pc = GetOverlappingPointClassifications();
                if (pc.Contains(PointLineClassification.Between))
                    return IntersectionType.OverlappingLines;
                // collinear segments touching end to end
                foreach (GMPoint2d a in new[] { pts[0], pts[1] })
                    foreach (GMPoint2d b in new[] { pts[2], pts[3] })
                        if (a.EqualPoint(b))
                        {
                            intersectionPoint = a;
                            return IntersectionType.IntersectingLines;
                        }
                return IntersectionType.None;
            }

            double t = Cross(qp, s) / denom;
            double u = Cross(qp, r) / denom;
            double tTol = r.Length > 0 ? tol / r.Length : 0;
            double uTol = s.Length > 0 ? tol / s.Length : 0;
            if (t < -tTol || t > 1 + tTol || u < -uTol || u > 1 + uTol)
                return IntersectionType.None;
            intersectionPoint = pts[0] + (t * r);
            return IntersectionType.IntersectingLines;
        }

        /// <summary>NullPoint unless Compute found the segments crossing or touching.</summary>
        public GMPoint2d GetIntersectionPoint()
        {
            return intersectionPoint;
        }

        /// <summary>
        /// For collinear segments: P1 and P2 against P3-P4, then P3 and P4 against P1-P2.
        /// </summary>
        public PointLineClassification[] GetOverlappingPointClassifications()
        {
            return new[]
            {
                Classify(pts[0], pts[2], pts[3]),
                Classify(pts[1], pts[2], pts[3]),
                Classify(pts[2], pts[0], pts[1]),
                Classify(pts[3], pts[0], pts[1]),
            };
        }

        private static PointLineClassification Classify(GMPoint2d p, GMPoint2d a, GMPoint2d b)
        {
            if (p.EqualPoint(a) || p.EqualPoint(b)) return PointLineClassification.AtEnd;
            GMVector2d ab = b - a;
            double len2 = ab.Dot(ab);
            if (len2 == 0) return PointLineClassification.Outside;
            double t = (p - a).Dot(ab) / len2;
            return t > 0 && t < 1 ? PointLineClassification.Between : PointLineClassification.Outside;
        }

        private static double Cross(GMVector2d a, GMVector2d b)
        {
            return a.I * b.J - a.J * b.I;
        }
    }
}
