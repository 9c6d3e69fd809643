/*
 * Measures pairs of section points in the offset-elevation plane, giving a signed distance, a
 * co-location test built on that distance, and a slope.
 */
using System;
using System.Linq;
using System.Windows;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public static class SectionPointDataExtensions
    {
        private const double _CoLocationTolerance = 1E-5;

        public static bool IsCoLocated(this SectionPointData p0, SectionPointData p1)
        {
            var dab = DistanceTo(p0, p1);
            var adab = Math.Abs(dab);
            // Taking the absolute value makes the test independent of argument order. Points
            // closer than 1E-5 count as the same location.
            return adab < _CoLocationTolerance;
        }

        public static double DistanceTo(this SectionPointData p0, SectionPointData p1)
        {
            // Direction from p0 to p1
            var v10 = p1.ToPoint() - p0.ToPoint();
            // The sign depends only on the offset direction. From (5,0) to (2,4) the vector is
            // (-3,4), so the result is -5. A purely vertical pair counts as positive.
            var sign = (v10.X >= 0.0) ? 1.0 : -1.0;
            return sign * v10.Length;
        }

        public static double SlopeFrom(this SectionPointData p0, SectionPointData p1)
        {
            var v01 = p1.ToPoint() - p0.ToPoint();
            // Equal offsets return positive infinity whichever way the elevation changes, and this
            // includes two identical points.
            if (v01.X == 0) return double.PositiveInfinity;
            return v01.Y / v01.X;
        }
    }
}
