using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities;
using BelviRen.Utilities.Clipper;
using GMPoint2d = BelviRen.Utilities.BaseGeometry.GMPoint2d;

namespace BelviRen.GsaGeometry.Links
{
    /// <summary>
    /// A set of points, forming a polygon
    /// </summary>
    public class GMPolygon
    {
        /// <summary>
        /// Discard tolerance, in internal units
        /// </summary>
        public const double AreaDiscardTolerance = 0.00001;

        /// <summary>
        /// Creates a polygon
        /// </summary>
        /// <param name="pointList">2D points</param>
        /// <param name="auxData">An object storing additional info</param>
        public GMPolygon(IEnumerable<GMPoint2d> pointList, object auxData = null)
        {
            Points = pointList.ToList();
            Elevation = 0;
            AuxData = auxData;
        }

        /// <summary>
        /// 2D Points composing the polygon
        /// </summary>
        public List<GMPoint2d> Points { get; private set; }

        /// <summary>
        /// Elevation of points
        /// </summary>
        public double Elevation { get; set; }

        /// <summary>
        /// An object storing additional info about this polygon
        /// </summary>
        public object AuxData { get; set; }

        /// <summary>
        /// Polygon area
        /// </summary>
        public double Area
        {
            get
            {
                // NaN marks an area not yet computed; Points is never reassigned after
                // construction, so the cached value is reused.
                if (double.IsNaN(_area))
                {
                    _area = ComputeArea();
                }
                return _area;
            }
        }

        private double _area = double.NaN;

        /// <summary>
        /// Computes area of this polygon
        /// </summary>
        /// <returns></returns>
        public double ComputeArea()
        {
            double area = 0;
            GMPoint2d centroid = GMPoint2d.NullPoint;
            // Any nonzero result (fewer than 3 points, or zero area) is reported as area 0.
            int computationResult = BelviRen.Utilities.BaseGeometry.Utils.AreaAndCentroidByPoints(Points.ToArray(), out area, out centroid);
            if(computationResult != 0)
            {
                return 0;
            }
            return area;
        }

        /// <summary>
        /// Orientation of polygon
        /// </summary>
        public enum Orientation
        {
            /// <summary>
            /// Clockwise
            /// </summary>
            CW,
            /// <summary>
            /// Counter-clockwise
            /// </summary>
            CCW
        }

        /// <summary>
        /// Clean this polygon, removing co-incident or nearly coincident vertices. Also simplifies degenerate polygons.
        /// </summary>
        public List<GMPolygon> CleanAndSimplify(Orientation orientationToSet, double areaDiscardTolerance = 0.0)
        {
            var ret = new List<GMPolygon>();
            var input = this.ToClipperPolygon();
            var clipperCleanedPoly = Clipper.CleanPolygon(input, ClipperEx.ClipperPointCoincidenceDistance);

            // Clipper.Area is signed, and the sign gives the orientation used below.
            var area = Clipper.Area(clipperCleanedPoly) / ClipperEx.ClipperAreaPrecision;

            // Polygons that collapse to about zero area after cleaning give an empty list and are
            // not simplified.
            if (Math.Abs(area) > areaDiscardTolerance)
            {
                // Even-odd filling splits a self-intersecting outline into simple pieces, each
                // checked again against the tolerance.
                var simplifiedPoly = Clipper.SimplifyPolygon(clipperCleanedPoly, PolyFillType.pftEvenOdd);
                foreach (var poly in simplifiedPoly)
                {
                    area = Clipper.Area(poly) / ClipperEx.ClipperAreaPrecision;
                    // skip discardable polygons
                    if (Math.Abs(area) <= areaDiscardTolerance)
                    {
                        continue;
                    }

                    // A negative area is taken as clockwise, so a piece is reversed whenever its
                    // sign differs from the requested orientation.
                    if (((area < 0) && (orientationToSet == Orientation.CCW))
                        || ((area > 0) && (orientationToSet == Orientation.CW)))
                    {
                        poly.Reverse();
                    }
                    ret.Add(new GMPolygon(from IntPoint p in poly select p.ConvertToGMPoint2d(), this.AuxData));
                }
            }
            return ret;
        }

        /// <summary>
        /// Computes difference between this and a polygon. This one goes first.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public IEnumerable<GMPolygon> Difference(GMPolygon other)
        {
            var clipper = new Clipper();
            clipper.AddPolygon(this.ToClipperPolygon(), PolyType.ptSubject);
            clipper.AddPolygon(other.ToClipperPolygon(), PolyType.ptClip);

            var solution = new List<List<IntPoint>>();
            clipper.Execute(ClipType.ctDifference, solution,
                PolyFillType.pftEvenOdd, PolyFillType.pftEvenOdd);

            List<GMPolygon> ret = null;
            if (solution.HasItems())
            {
                // Absolute areas are summed, so holes add to the total instead of cancelling it.
                var totArea = solution.Select(s => Math.Abs(Clipper.Area(s)) / ClipperEx.ClipperAreaPrecision).Sum();

                // A difference whose total area is under AreaDiscardTolerance is treated as empty,
                // which absorbs rounding slivers along shared edges.
                if (Math.Abs(totArea) < AreaDiscardTolerance)
                    // discard this
                {
                    solution.Clear(); 
                }

                if (solution.HasItems())
                {
                    // Results are reversed when this polygon has negative area, so they share this
                    // polygon's orientation.
                    ret = solution.Select(poly => new GMPolygon(poly.ConvertToGMPoint2dList(this.Area < 0), this.AuxData)).ToList();
                }
                
            }
            // An empty list is returned, never null, so callers such as Contains can call IsEmpty
            // directly.
            return ret ?? new List<GMPolygon>();
        }

        /// <summary>
        /// True iff this contains other. Both polygons are supposed to be convex. If both are the same, false is returned 
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Contains(GMPolygon other)
        {
            // The area check runs first and skips the clipping when it fails; equal areas give
            // false, so a polygon does not contain itself.
            return (Math.Abs(this.Area) > Math.Abs(other.Area)) &&  //can't contain a bigger or equal polygon
                  other.Difference(this).IsEmpty();
        }

        /// <summary>
        /// Union with an other polygon
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public IEnumerable<GMPolygon> Union(GMPolygon other)
        {
            var clipper = new Clipper();
            clipper.AddPolygon(this.ToClipperPolygon(), PolyType.ptSubject);
            clipper.AddPolygon(other.ToClipperPolygon(), PolyType.ptClip);

            var solution = new List<List<IntPoint>>();
            clipper.Execute(ClipType.ctUnion, solution,
                PolyFillType.pftEvenOdd, PolyFillType.pftEvenOdd);

            // Results follow this polygon's orientation and AuxData, not those of other.
            return (solution.HasItems())
                ? solution.Select(poly => new GMPolygon(poly.ConvertToGMPoint2dList(this.Area < 0), this.AuxData)).ToList()
                : new List<GMPolygon>();
        }

        /// <summary>
        /// Union of a set of polygons. Orientation and AuxData will be taken from the first element of the set
        /// </summary>
        /// <param name="polygons"></param>
        /// <returns></returns>
        public static IEnumerable<GMPolygon> Union(IEnumerable<GMPolygon> polygons)
        {
            List<GMPolygon> ret = null;
            if (polygons.HasItems())
            {
                var clipper = new Clipper();
                // All inputs are added as subject with no clip polygons, each given the same
                // orientation first, so non-zero filling merges overlaps.
                foreach (var input in polygons.ToClipperPolygons())
                {
                    if (Clipper.Area(input) < 0)
                    {
                        input.Reverse();
                    }
                    clipper.AddPolygon(input, PolyType.ptSubject);
                }

                var solution = new List<List<IntPoint>>();
                clipper.Execute(ClipType.ctUnion, solution,
                    PolyFillType.pftNonZero, PolyFillType.pftNonZero);

                if (solution.HasItems())
                {
                    // Orientation and AuxData come from the first input only.
                    var sample = polygons.ElementAt(0);
                    ret = new List<GMPolygon>(solution.Select(poly => new GMPolygon(poly.ConvertToGMPoint2dList(sample.Area < 0), sample.AuxData)));
                }
            }

            return ret ?? new List<GMPolygon>();
        }

        /// <summary>
        /// Offset the geometry of the polygon
        /// </summary>
        /// <param name="dist">Self-explanatory</param>
        public IEnumerable<GMPolygon> Offset(double dist)
        {
            // The distance is scaled to integer units; square joins cut the corners off at offset
            // vertices.
            var ret = Clipper.OffsetPolygons(new List<List<IntPoint>>() { this.ToClipperPolygon() }, dist * ClipperEx.ClipperPrecision, JoinType.jtSquare);
            return ret.Select(poly => new GMPolygon(poly.ConvertToGMPoint2dList(this.Area < 0), this.AuxData));
        }

        /// <summary>
        /// Reversed set of points. The reason is that curve operators have no natural way to accept
        /// a curve in input and return its reversed counterpart
        /// </summary>
        /// <returns></returns>
        public IEnumerable<GMPoint2d> ReversedPoints()
        {
            return this.Points.AsEnumerable().Reverse();
        }

        /// <summary>
        /// Tests if this Polygon is identical to an other, up to area tolerances and direction of points
        /// </summary>
        /// <param name="other"></param>
        public bool IsIdenticalTo(GMPolygon other)
        {
            // Area equality is checked first so that the two clipping runs are skipped when the
            // areas differ.
            return LinkUtilities.FuzzyEquals(Math.Abs(this.Area), Math.Abs(other.Area), GMPolygon.AreaDiscardTolerance)
                && other.Difference(this).IsEmpty()
                && this.Difference(other).IsEmpty();
        }
    }
}
