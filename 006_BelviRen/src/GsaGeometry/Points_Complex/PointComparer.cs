/*
 * Equates points lying within 1e-10 of each other; every point gets the same hash code.
 */
namespace BelviRen.GsaGeometry.Points_Complex {

	using System.Collections.Generic;
	using System.Windows;

	public class PointComparer : IEqualityComparer<Point> {
		readonly double _tol = 1e-10;

		public bool Equals(Point x, Point y) {
			return (x - y).Length <= _tol;
		}

		public int GetHashCode(Point obj) {
			return 0;
		}
	}
}
