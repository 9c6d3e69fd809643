using System;
using System.Collections.Generic;
using System.Linq;
using GMPoint2d = BelviRen.Utilities.BaseGeometry.GMPoint2d;
using GMPoint3d = BelviRen.Utilities.BaseGeometry.GMPoint3d;
using GMVector2d = BelviRen.Utilities.BaseGeometry.GMVector2d;
using GMVector3d = BelviRen.Utilities.BaseGeometry.GMVector3d;
using BelviRen.Utilities;
using BelviRen.GsaGeometry.Links;

namespace BelviRen.Utilities.BaseGeometry
{
    public static partial class Utils
    {
        /// <summary>
        /// Computes an approximation of the angle defined by points p1-p2, in degrees
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <returns></returns>
        public static double Theta(GMPoint2d p1, GMPoint2d p2)
        {
            // This is a pseudo-angle based on dy/(|dx|+|dy|), not an arctangent. It is exact only
            // at multiples of 45 degrees and increases monotonically with the true angle.
            var dx = p2.X - p1.X;
            var ax = Math.Abs(dx);
            var dy = p2.Y - p1.Y;
            var ay = Math.Abs(dy);
            // Coincident points give 0 rather than a division by zero.
            var t = (MathUtils.Sign(ax + ay, 0) == 0) ? 0 : dy / (ax + ay);
            if (dx < 0)
            {
                // For the left half-plane this gives t in [1,3], which maps to 90..270 degrees.
                t = 2 - t;
            }
            else if (dy < 0)
            {
                // For the lower-right quadrant t is in (-1,0), so this gives (3,4), which maps to
                // 270..360 degrees.
                t = 4 + t;
            }
            return t * 90.0;
        }

        /// <summary>
        /// Computes the approximate clockwise angle from the x-axis, in first quadrant
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <returns></returns>
        public static double ApproxAzm(GMPoint2d p1, GMPoint2d p2)
        {
            // Turns the counterclockwise pseudo-angle into a clockwise angle from +Y. For example,
            // Theta 0 gives 450, then 90; Theta 90 gives 360, which is snapped to 0.
            var azmCandidate = 450.0 - Theta(p1, p2);
            if (LinkUtilities.FuzzyEquals(azmCandidate, 360, 1E-12))
            {
                azmCandidate = 0.0;
            }
            if (azmCandidate > 360.0)
            {
                azmCandidate -= 360;
            }

            return azmCandidate;
        }

        /// <summary>
        /// Computes the approximate counterclockwise angle from the x-axis, in first quadrant
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <returns></returns>
        public static double ApproxInverseAzm(GMPoint2d p1, GMPoint2d p2)
        {
            // Theta 0 gives -270, which wraps to 90; Theta 270 gives 0.
            double inverseAzmCandidate = Theta(p1, p2) - 270.0;
            if (inverseAzmCandidate < 0)
            {
                inverseAzmCandidate += 360;
            }
            return inverseAzmCandidate;
        }

        /// <summary>
        /// Computes the signed area and the centroid of a polygon.
        /// </summary>
        /// <returns>0 = regular operation, 1 = not a polygon, 2 = infinite centroid</returns>
        public static int AreaAndCentroidByPoints(GMPoint2d[] points, out double area, out GMPoint2d centroid)
        {
            int result = 0;
            area = 0;
            centroid = GMPoint2d.NullPoint;

            int N = points.Count();
            if (N < 3)
            {
                result = 1;
            }
            else
            {
                double sumX = 0;
                double sumY = 0;
                double A = 0;

                // i starts at the last vertex, so the closing edge from the last point to the
                // first is included and the input need not repeat its first point.
                int i = N - 1;
                for (int j = 0; j < N; j++)
                {
                    GMPoint2d prev = points[i];
                    GMPoint2d curr = points[j];

                    // Cross product of the segment end points
                    double A0 = (prev.X * curr.Y) - (prev.Y * curr.X);
                    A += A0;

                    sumX += (prev.X + curr.X) * A0;
                    sumY += (prev.Y + curr.Y) * A0;

                    // Get ready for next loop/test next segment.
                    i = j;
                }

                // A is twice the signed area (shoelace formula); counterclockwise input gives a
                // positive area. The unit square (0,0),(1,0),(1,1),(0,1) gives A = 2, area 1,
                // centroid (0.5,0.5).
                area = A / 2.0;

                // If the area is zero, then this has an infinite center, regardless of where the borders are.
                if (MathUtils.Sign(A, 0) == 0)
                {
                    // On this result area stays 0 and centroid stays NullPoint.
                    result = 2;
                }
                else
                {
                    centroid = new GMPoint2d(sumX / (3.0 * A), sumY / (3.0 * A));
                }
            }

            return result;
        }

        /// <summary>
        /// Expands a center point into a square
        /// </summary>
        /// <param name="cpt"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        /// <returns></returns>
        public static IEnumerable<GMPoint2d> RectangleFromCenter(this GMPoint2d cpt, double width, double height)
        {
            List<GMPoint2d> expandedPolygon = new List<GMPoint2d>();
            double halfWidth = 0.5 * width;
            double halfHeight = 0.5 * height;
            // Corners are added counterclockwise from the lower-left when width and height are
            // positive; the ring is left open.
            expandedPolygon.Add(cpt + new GMVector2d(-halfWidth, -halfHeight));
            expandedPolygon.Add(cpt + new GMVector2d(halfWidth, -halfHeight));
            expandedPolygon.Add(cpt + new GMVector2d(halfWidth, halfHeight));
            expandedPolygon.Add(cpt + new GMVector2d(-halfWidth, halfHeight));
            return expandedPolygon;
        }
        
        /// <summary>
        /// Computes parameter for a point lying on a line
        /// </summary>
        /// <param name="ptOnLine"></param>
        /// <param name="linePts"></param>
        /// <returns></returns>
        public static double ComputePointOnLineParameter(this GMPoint2d ptOnLine, IEnumerable<GMPoint2d> linePts)
        {
            var dirX = linePts.ElementAt(1).X - linePts.ElementAt(0).X;
            var dirY = linePts.ElementAt(1).Y - linePts.ElementAt(0).Y;

            // Dividing by the larger component avoids division by zero except when the two line
            // points coincide. Only the first two points of linePts are used.
            if (Math.Abs(dirX) > Math.Abs(dirY))
            {
                return (ptOnLine.X - linePts.ElementAt(0).X) / dirX;
            }
            else
            {
                return (ptOnLine.Y - linePts.ElementAt(0).Y) / dirY;
            }
        }

        /// <summary>
        /// Ensures the polygon has its first and last items coincident
        /// </summary>
        /// <param name="polygon"></param>
        /// <returns></returns>
        public static IEnumerable<GMPoint2d> ClosePolygon(this IEnumerable<GMPoint2d> polygon)
        {
            var ret = polygon.ToList();
            if (ret.Count > 0)
            {
                // An empty input is returned unchanged rather than failing.
                if (!ret[0].EqualPoint(ret[ret.Count - 1]))
                {
                    ret.Add(ret[0]);
                }
            }
            return ret;
        }

        /// <summary>
        /// Ensures the polygon has its first and last items coincident
        /// </summary>
        /// <param name="polygon"></param>
        /// <returns></returns>
        public static IEnumerable<GMPoint3d> ClosePolygon(this IEnumerable<GMPoint3d> polygon)
        {
            var ret = polygon.ToList();
            if (ret.Count > 0)
            {
                if (!ret[0].EqualPoint(ret[ret.Count - 1]))
                {
                    ret.Add(ret[0]);
                }
            }
            return ret;
        }

        /// <summary>
        /// Locates points based on their elevation data
        /// </summary>
        /// <param name="poly">Input poly</param>
        /// <param name="vertexDistances">Input vertex distances</param>
        /// <param name="locateDistances">Points to interpolate</param>
        /// <returns></returns>
        private static List<GMPoint3d> LocatePoints(IEnumerable<GMPoint3d> poly, double[] vertexDistances, double[] locateDistances)
        {
            List<GMPoint3d> ret = new List<GMPoint3d>();
            int n = poly.Count();
            Array.ForEach(locateDistances, (ld) => {
                // vertexDistances must be sorted ascending with one entry per vertex; a miss gives
                // the index of the next larger distance.
                int loc = Array.BinarySearch(vertexDistances, ld);
                if(loc < 0)
                {
                    loc = ~loc;
                }
                if(loc == n)
                {
                    // Distances past the last vertex are clamped to the last vertex.
                    ret.Add(poly.ElementAt(n-1));
                    return;
                }

                if(loc == 0)
                {
                    // Distances at or before the first vertex are clamped to the first vertex.
                    ret.Add(poly.ElementAt(0));
                    return;
                }

                // loc is at least 1 here, so loc-1 is a valid index.
                GMVector3d dir = GMVector3d.FromPoints(poly.ElementAt(loc-1), poly.ElementAt(loc));
                dir.Normalize();

                // This steps back from vertex loc along the unit direction, because ld -
                // vertexDistances[loc] is zero or negative.
                ret.Add(poly.ElementAt(loc) + (ld - vertexDistances[loc]) * dir);
            });
            return ret;
        }
    }
}
