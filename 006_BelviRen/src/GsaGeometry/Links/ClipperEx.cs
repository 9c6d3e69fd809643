/*
 * Converts between double-precision 2D points and Clipper's integer points by scaling by ten to
 * the eighth power. Polygon-list conversions map each point through ToIntPoint, and
 * ConvertToGMPoint2dList maps integer points back, optionally closing and reversing them.
 * CleanPolyline round-trips a polyline through Clipper's cleaning using the shared coincidence
 * distance.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows;
using GMPoint2d = BelviRen.Utilities.BaseGeometry.GMPoint2d;
using GMPoint3d = BelviRen.Utilities.BaseGeometry.GMPoint3d;
using GMVector2d = BelviRen.Utilities.BaseGeometry.GMVector2d;
using BelviRen.Utilities;
using BelviRen.Utilities.Clipper;

namespace BelviRen.GsaGeometry.Links
{
    public static class ClipperEx
    {
        public const int ClipperPrecisionDigits = 8; // 8-digit precision
        public static double ClipperPrecision = Math.Pow(10, ClipperPrecisionDigits);
        /// <summary>
        /// Clipper areas come back in squared integer units, so dividing by this factor (10^16)
        /// returns an area in original units.
        /// </summary>
        public static double ClipperAreaPrecision = ClipperPrecision * ClipperPrecision;
        public static double ClipperPolylineOffsetLimit = 10;
        /// <summary>
        /// Measured in integer units: sqrt(2)*1e8*0.001 is about 141421, which is 0.0014 in
        /// original units, the diagonal of a 0.001 square.
        /// </summary>
        public static double ClipperPointCoincidenceDistance = Math.Sqrt(2) * ClipperPrecision * 0.001;

        public static List<List<IntPoint>> ToClipperPolygons(this IEnumerable<IEnumerable<GMPoint2d>> polyPointLists)
        {
            return new List<List<IntPoint>>(polyPointLists.Select(plist => ToClipperPolygon(plist)));
        }

        public static List<List<IntPoint>> ToClipperPolygons(this IEnumerable<GMPolygon> polygons)
        {
            return new List<List<IntPoint>>(polygons.Select(poly => ToClipperPolygon(poly)));
        }

        public static List<IntPoint> ToClipperPolygon(this IEnumerable<GMPoint2d> polyPoints)
        {
            return new List<IntPoint>(polyPoints.Select(p => ToIntPoint(p)));
        }

        public static List<IntPoint> ToClipperPolygon(this GMPolygon poly)
        {
            return new List<IntPoint>(from GMPoint2d p in poly.Points select p.ToIntPoint());
        }

        public static IntPoint ToIntPoint(this GMPoint2d gmPt)
        {
            // The long cast truncates toward zero, so X=1.234567891 becomes 123456789. Magnitudes
            // above about 9.2e10 fall outside the long range.
            return new IntPoint((long)(gmPt.X * ClipperPrecision), (long)(gmPt.Y * ClipperPrecision));
        }

        public static GMPoint2d ConvertToGMPoint2d(this IntPoint intPt)
        {
            // Division restores the scale but not the truncated digits, so a round trip can shift
            // a coordinate by up to 1e-8.
            return new GMPoint2d(intPt.X / ClipperPrecision, intPt.Y / ClipperPrecision);
        }

        public static GMPoint3d ConvertToGMPoint3d(this IntPoint intPt)
        {
            return new GMPoint3d(intPt.X / ClipperPrecision, intPt.Y / ClipperPrecision, 0);
        }

        public static IEnumerable<GMPoint2d> ConvertToGMPoint2dList(
            this List<IntPoint> pgon, bool reverse = false, bool forceClose = false)
        {
            var ret = new List<GMPoint2d>(from IntPoint p in pgon select p.ConvertToGMPoint2d());
            if (forceClose)
            {
                // With forceClose set, the list must hold at least one point, because ret[0] is
                // read unconditionally.
                if (!ret[0].EqualPoint(ret[ret.Count - 1]))
                {
                    ret.Add(ret[0]);
                }
            }

            // Reversal runs after closing, so the repeated closing point stays at both ends.
            if (reverse)
            {
                ret.Reverse();
            }

            return ret;
        }

        public static IEnumerable<GMPoint2d> CleanPolyline(this IEnumerable<GMPoint2d> polyline)
        {

            var clipperPoly = polyline.ToClipperPolygon();
            var cleanedClipperPoly = Clipper.CleanPolygon(clipperPoly, ClipperPointCoincidenceDistance);

            var ret = cleanedClipperPoly.ConvertToGMPoint2dList().ToList();
            return ret;
        }
    }
}
