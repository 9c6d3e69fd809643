using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities.BaseGeometry
{
    /// <summary>
    /// A 2-D point of the polygon and end-area geometry (X offset, Y elevation). NullPoint (NaN)
    /// marks "no point".
    /// </summary>
    [Serializable]
    public struct GMPoint2d
    {
        /// <summary>Points closer than this on both axes are the same point.</summary>
        public const double PointEqualTol = 1e-6;

        public GMPoint2d(double x, double y)
            : this()
        {
            X = x;
            Y = y;
        }

        public GMPoint2d(System.Windows.Point other)
            : this(other.X, other.Y)
        {
        }

        public GMPoint2d(GMPoint2d other)
            : this(other.X, other.Y)
        {
        }

        public double X { get; set; }

        public double Y { get; set; }

        public static readonly GMPoint2d Origin = new GMPoint2d(0, 0);

        public static readonly GMPoint2d UnitScale = new GMPoint2d(1, 1);

        public static readonly GMPoint2d NullPoint = new GMPoint2d(double.NaN, double.NaN);

        public bool IsNull
        {
            get { return double.IsNaN(X) || double.IsNaN(Y); }
        }

        public static GMPoint2d MidPoint(GMPoint2d p1, GMPoint2d p2)
        {
            return new GMPoint2d((p1.X + p2.X) / 2.0, (p1.Y + p2.Y) / 2.0);
        }

        public bool EqualPoint(GMPoint2d other, double tolerance = PointEqualTol)
        {
            return Math.Abs(X - other.X) <= tolerance && Math.Abs(Y - other.Y) <= tolerance;
        }

        public double DistanceTo(GMPoint2d other)
        {
            return (other - this).Length;
        }

        /// <summary>
        /// Which side of the directed line from line[0] to line[1] the point lies on (left is
        /// counter-clockwise); within PointEqualTol of the line it is On.
        /// </summary>
        public PointLineRelationship GetOrientaionWRTLine(IEnumerable<GMPoint2d> line)
        {
            GMPoint2d a = line.First();
            GMPoint2d b = line.ElementAt(1);
            GMVector2d dir = b - a;
            double len = dir.Length;
            double cross = dir.I * (Y - a.Y) - dir.J * (X - a.X);
            double dist = len > 0 ? cross / len : DistanceTo(a);
            if (Math.Abs(dist) <= PointEqualTol) return PointLineRelationship.On;
            return dist > 0 ? PointLineRelationship.LeftOf : PointLineRelationship.RightOf;
        }

        /// <summary>
        /// True when the point lies further left (smaller X) than other; at the same X (within
        /// PointEqualTol), when lowerBreaksTie, the lower point counts as further left.
        /// </summary>
        public bool LeftOf(GMPoint2d other, bool lowerBreaksTie)
        {
            if (Math.Abs(X - other.X) > PointEqualTol) return X < other.X;
            return lowerBreaksTie && Y < other.Y - PointEqualTol;
        }

        /// <summary>
        /// True when the point lies further right (larger X) than other; at the same X, when
        /// lowerBreaksTie, the lower point counts as further right.
        /// </summary>
        public bool RightOf(GMPoint2d other, bool lowerBreaksTie)
        {
            if (Math.Abs(X - other.X) > PointEqualTol) return X > other.X;
            return lowerBreaksTie && Y < other.Y - PointEqualTol;
        }

        public GMPoint2d ApplyTransform(GMTransform2d transform)
        {
            return transform.Apply(this);
        }

        public static GMPoint2d operator +(GMPoint2d p, GMVector2d v)
        {
            return new GMPoint2d(p.X + v.I, p.Y + v.J);
        }

        public static GMPoint2d operator -(GMPoint2d p, GMVector2d v)
        {
            return new GMPoint2d(p.X - v.I, p.Y - v.J);
        }

        /// <summary>Coordinate by coordinate, as scale factors combine.</summary>
        public static GMPoint2d operator *(GMPoint2d p1, GMPoint2d p2)
        {
            return new GMPoint2d(p1.X * p2.X, p1.Y * p2.Y);
        }

        /// <summary>Coordinate by coordinate, as translations combine.</summary>
        public static GMPoint2d operator +(GMPoint2d p1, GMPoint2d p2)
        {
            return new GMPoint2d(p1.X + p2.X, p1.Y + p2.Y);
        }

        public static GMVector2d operator -(GMPoint2d p1, GMPoint2d p2)
        {
            return new GMVector2d(p1.X - p2.X, p1.Y - p2.Y);
        }

        public override string ToString()
        {
            return string.Format("({0}, {1})", X, Y);
        }
    }
}
