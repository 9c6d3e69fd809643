using System;

namespace BelviRen.Utilities.BaseGeometry
{
    /// <summary>
    /// A 3-D point; the section code stores (station, offset, elevation) in (X, Y, Z).
    /// </summary>
    [Serializable]
    public struct GMPoint3d
    {
        public GMPoint3d(double x, double y, double z)
            : this()
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X { get; set; }

        public double Y { get; set; }

        public double Z { get; set; }

        public GMVector3d ToGMVector3d()
        {
            return new GMVector3d(this);
        }

        public bool EqualPoint(GMPoint3d other, double tolerance = GMPoint2d.PointEqualTol)
        {
            return Math.Abs(X - other.X) <= tolerance && Math.Abs(Y - other.Y) <= tolerance && Math.Abs(Z - other.Z) <= tolerance;
        }

        public static GMPoint3d operator +(GMPoint3d p, GMVector3d v)
        {
            return new GMPoint3d(p.X + v.I, p.Y + v.J, p.Z + v.K);
        }

        public override string ToString()
        {
            return string.Format("({0}, {1}, {2})", X, Y, Z);
        }
    }
}
