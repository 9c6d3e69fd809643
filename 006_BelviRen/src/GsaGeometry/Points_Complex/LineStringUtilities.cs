/*
 * Treats point lists as profiles across X and finds the elevation at an X, the vertical gap from a
 * point to a profile, whether a point lies above it, and where line strings cross. The elevation
 * helpers walk consecutive vertex pairs and take the first segment whose X range holds the value.
 * IntersectSurfaces runs IntersectLineString per segment, keeping only slope-based hits that
 * ProjectsToSegment places on both segments.
 */
namespace BelviRen.GsaGeometry.Points_Complex {

	using SaGeometryBase;
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Windows;
	using Utilities;

	internal static class LineStringUtilities {
		private static double _tol = 1e-6;

		public static double Tolerance {
			get { return _tol; }
		}

		/// <summary>
		/// Wraps p in a new hidden, deferred SaPointBase tied to geom, with empty codes and the
		/// caller's Exists flag.
		/// </summary>
		public static SaPointBase ToMidPoint(this Point p, GsaGeometryBase geom, Boolean Exists) {
			var newPt = new SaPointBase();

			newPt.Id = -2;
			newPt.IsDeferred = true;

			newPt.GeometryId = geom.GeometryId;
			newPt.SetGeom(geom);

			newPt.Codes = string.Empty;
			newPt.IsHidden = true;

			newPt.FromPoint(p);

			newPt.Exists = Exists;

			return newPt;
		}

		/// <summary>
		/// Returns the profile's Y at pt.X minus pt.Y, so a positive result means the point is
		/// below; e.g. segment (0,0)-(10,5) and pt (4,1) give 2 - 1 = 1. NaN when pt.X lies outside
		/// every segment.
		/// </summary>
		public static Double DeltaElevToLineString(this Point pt, IEnumerable<Point> LsVerts, Boolean IsSorted = true) {
			var ret = Double.NaN;

			var verts = (IsSorted ? LsVerts : LsVerts.OrderBy(p => p.X)).ToArray();

			for (var n = 1; n < verts.Count(); n++) {
				if (pt.IsInProjectedBoundsX(verts.ElementAt(n - 1), verts.ElementAt(n))) {
					ret = pt.VertDistToLineSeg(verts.ElementAt(n - 1), verts.ElementAt(n));

					if (!Double.IsNaN(ret))
						break;

					if (pt.X > Math.Max(verts.ElementAt(n - 1).X, verts.ElementAt(n).X))
						break;
				}
			}

			return ret;
		}

		/// <summary>
		/// Interpolates linearly on the first segment covering offset: (0,0)-(10,5) at 4 gives 4 *
		/// 0.5 + 0 = 2. A vertical segment yields its higher Y; NaN when no segment covers offset.
		/// </summary>
		public static Double ElevOnSurface(this Double offset, IEnumerable<Point> LsVerts, Boolean IsSorted = true) {
			var ret = Double.NaN;

			var verts = (IsSorted ? LsVerts : LsVerts.OrderBy(p => p.X)).ToArray();

			for (var n = 1; n < verts.Count(); n++) {
				if (offset.IsInProjectedBoundsX(verts.ElementAt(n - 1), verts.ElementAt(n))) {
					var p0 = verts.ElementAt(n - 1);
					var p1 = verts.ElementAt(n);
					var ds = p1 - p0;

					if (ds.X == 0)
						ret = Math.Max(p0.Y, p1.Y);
					else {
						var slope = ds.Y / ds.X;

						ret = (offset - p0.X) * slope;
						ret = ret + p0.Y;
					}

					if (!Double.IsNaN(ret))
						break;

					if (offset > Math.Max(p0.X, p1.X))
						break;
				}
			}

			return ret;
		}

		/// <summary>
		/// False for an empty surface, and also when pt.X is outside the surface, since comparing
		/// with NaN is false. Sorts the surface by default.
		/// </summary>
		public static Boolean IsAboveSurface(this Point pt, IEnumerable<Point> SurfPts, Boolean IsSorted = false) {
			var ret = false;

			if (SurfPts.HasItems()) {
				var h = ElevOnSurface(pt.X, SurfPts, IsSorted);

				ret = pt.Y > h;
			}
			
			return ret;
		}
		
		public static Boolean IsInProjectedBoundsX(this Point pt, Point P0, Point P1, Boolean Inclusive = true) { return pt.X.IsInProjectedBoundsX(P0, P1, Inclusive); }
		/// <summary>
		/// Rounding to 10 decimals lets X values that differ only by floating-point noise match a
		/// segment end; the endpoints may come in either order.
		/// </summary>
		public static Boolean IsInProjectedBoundsX(this Double x, Point P0, Point P1, Boolean Inclusive = true) {
			x = Math.Round(x, 10);
			var px0 = Math.Round(P0.X, 10);
			var px1 = Math.Round(P1.X, 10);

			if (Inclusive)
				return px0 < px1 ? (px0 <= x && x <= px1) : (px1 <= x && x <= px0);
			else
				return px0 < px1 ? (px0 < x && x < px1) : (px1 < x && x < px0);
		}


		public static Double VertDistToLineSeg(this Point pt, Point P0, Point P1) {
			// return the difference between the y-value of the P0,P1 line-segment at pt.X
			// and pt.Y (pt.X assumed to be within bounds of line segment)
			var pL = (P0.X < P1.X) ? P0 : P1;
			var pR = (P0.X < P1.X) ? P1 : P0;

			var dx = pt.X - pL.X;

			// Vertical segments have no single Y at pt.X, so NaN is returned.
			var slope = (pL.X == pR.X) ? Double.NaN : (pR.Y - pL.Y) / (pR.X - pL.X);
			if (Double.IsNaN(slope))
				return Double.NaN;

			var run = slope * dx;

			var pret = new Point(pt.X, pL.Y + run);

			var ret = pret.Y - pt.Y;

			return ret;
		}


		/// <summary>
		/// Reports the first target segment whose line crosses the P0-P1 line at a point on both
		/// segments; with ExcludeStartPoint a hit within _tol of the target's first vertex is
		/// skipped and the search continues. IntersectionPoint is NaN when nothing is found.
		/// </summary>
		public static bool IntersectLineString(Point P0, Point P1, IEnumerable<Point> target, Boolean ExcludeStartPoint, out Point IntersectionPoint) {
			var ret = false;

			var vectorFromSource = P1 - P0;
			var slopeFromSource = RoundedSlopeGeometryHelper.GetSlope(vectorFromSource);
			var pIxOut = new Point(Double.NaN, Double.NaN);

			if (target.HasItems()) {
				for (var n = 1; n < target.Count(); n++) {
					var ts = target.ElementAt(n - 1);
					var te = target.ElementAt(n);

					var vectorInTarget = te - ts;
					var slopeInTarget = RoundedSlopeGeometryHelper.GetSlope(vectorInTarget);

					if (GsaGeometryHelper.IntersectLines(P0, target.ElementAt(n - 1), slopeFromSource, slopeInTarget, out pIxOut)) {
						if (pIxOut.ProjectsToSegment(ts, te) && pIxOut.ProjectsToSegment(P0, P1)) {
							if ((pIxOut - target.First()).Length < _tol && ExcludeStartPoint) {
								continue;
							}
							ret = true;
							break;
						}
					}
				}
			}

			IntersectionPoint = ret ? pIxOut : new Point(Double.NaN, Double.NaN);

			return ret;
		}

		private static Boolean ProjectsToSegment(this Point testPt, Point startPt, Point endPt) {
			var vect = endPt - startPt;

			// Axis-aligned segments are tested along their varying coordinate only; others by
			// their bounding rectangle.
			if (vect.X == 0d)
				return IsValueInLimits(testPt.Y, startPt.Y, endPt.Y);

			if (vect.Y == 0d)
				return IsValueInLimits(testPt.X, startPt.X, endPt.X);

			var rc = new Rect(startPt, endPt);

			return rc.Contains(testPt);
		}


		/// <summary>
		/// NaN bounds leave that side open; X is scaled by side before its comparison.
		/// </summary>
		private static Boolean IsInsideBox(this Point p, double minX, double maxX, double minY, double maxY, double side) {
			var ret = true;

			var dx = p.X * side;

			if (Double.IsNaN(minX)) {
				ret = Double.IsNaN(maxX) || dx <= maxX;
			}

			else if (Double.IsNaN(maxX)) {
				ret = (minX <= dx);
			}

			else {
				ret = (minX <= dx) && (dx <= maxX);
			}

			if (ret) {
				if (Double.IsNaN(minY)) {
					ret = Double.IsNaN(maxY) || p.Y <= maxY;
				}

				else if (double.IsNaN(maxY)) {
					ret = (minY <= p.Y);
				}

				else {
					ret = (minY <= p.Y) && (p.Y <= maxY);
				}
			}

			return ret;
		}


		public static Boolean IsValueInLimits(this Double testval, Double lim0, Double lim1) {
			var lim0xOut = Math.Min(lim0, lim1);
			var lim1xOut = Math.Max(lim0, lim1);

			return lim0xOut <= testval && testval <= lim1xOut;
		}


		/// <summary>
		/// Collects at most one hit per s0 segment; pts is null, not empty, when none are found.
		/// </summary>
		public static Boolean IntersectSurfaces(IEnumerable<Point> s0, IEnumerable<Point> s1, out IEnumerable<Point> pts) {
			var ptsOut = new List<Point>();

			if (s0.HasNOrMoreItems(2) && s1.HasItems()) {
				for (var n1 = 1; n1 < s0.Count(); n1++) {
					var ps1 = s0.ElementAt(n1);
					var ps0 = s0.ElementAt(n1 - 1);

					var hit = default(Point);

					if (IntersectLineString(ps0, ps1, s1, true, out hit)) {
						ptsOut.Add(hit);
					}
				}
			}

			pts = ptsOut.HasItems() ? ptsOut : null;

			return pts.HasItems();

		}
	}
}
