// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Point3d (see stubs/AutoCAD).
using System;
using System.Globalization;

namespace Autodesk.AutoCAD.Geometry
{
    public struct Point3d : IEquatable<Point3d>
    {
        public Point3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public Point3d(double[] xyz) : this(xyz[0], xyz[1], xyz.Length > 2 ? xyz[2] : 0) { }

        public double X { get; }
        public double Y { get; }
        public double Z { get; }

        public static Point3d Origin => new Point3d(0, 0, 0);

        public double this[int index] => index == 0 ? X : index == 1 ? Y : Z;

        public double DistanceTo(Point3d point) => (point - this).Length;
        public Vector3d GetVectorTo(Point3d point) => point - this;
        public Point3d Add(Vector3d vector) => this + vector;
        public Point3d Subtract(Vector3d vector) => this - vector;
        public Point3d MultiplyBy(double factor) => new Point3d(X * factor, Y * factor, Z * factor);
        public Point3d DivideBy(double divisor) => new Point3d(X / divisor, Y / divisor, Z / divisor);
        public Point3d TransformBy(Matrix3d matrix) => matrix * this;
        public Point2d Convert2d() => new Point2d(X, Y);
        /// <summary>The point's coordinates in the plane's own system (origin at the plane's point, axes by the arbitrary-axis rule).</summary>
        public Point2d Convert2d(Plane plane)
        {
            Point3d local = Matrix3d.PlaneToWorld(plane.Normal).Inverse() * (this - plane.PointOnPlane.GetAsVector());
            return new Point2d(local.X, local.Y);
        }

        /// <summary>The point moved along the direction onto the plane.</summary>
        public Point3d Project(Plane plane, Vector3d projectDirection)
        {
            double t = plane.Normal.DotProduct(plane.PointOnPlane - this) / plane.Normal.DotProduct(projectDirection);
            return this + projectDirection * t;
        }
        public Vector3d GetAsVector() => new Vector3d(X, Y, Z);
        public double[] ToArray() => new[] { X, Y, Z };

        public bool IsEqualTo(Point3d point) => IsEqualTo(point, Tolerance.Global);
        public bool IsEqualTo(Point3d point, Tolerance tolerance) => DistanceTo(point) <= tolerance.EqualPoint;

        public static Point3d operator +(Point3d p, Vector3d v) => new Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z);
        public static Point3d operator -(Point3d p, Vector3d v) => new Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z);
        public static Vector3d operator -(Point3d a, Point3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Point3d operator *(double factor, Point3d p) => p.MultiplyBy(factor);
        public static Point3d operator *(Point3d p, double factor) => p.MultiplyBy(factor);
        public static Point3d operator /(Point3d p, double divisor) => p.DivideBy(divisor);
        // as in AutoCAD, == and != compare within Tolerance.Global (Equals is exact)
        public static bool operator ==(Point3d a, Point3d b) => a.IsEqualTo(b);
        public static bool operator !=(Point3d a, Point3d b) => !a.IsEqualTo(b);

        public bool Equals(Point3d other) => X == other.X && Y == other.Y && Z == other.Z;
        public override bool Equals(object obj) => obj is Point3d p && Equals(p);
        public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() * 31) ^ (Z.GetHashCode() * 17);

        public override string ToString() => "(" + Format(X) + "," + Format(Y) + "," + Format(Z) + ")";

        internal static string Format(double value) => value.ToString("R", CultureInfo.InvariantCulture);
    }
}
