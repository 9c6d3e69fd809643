/*
 * Defines mutable 2D and 3D double-precision vector value types with arithmetic, length, dot and
 * cross products, in-place normalization, rotation and perpendiculars. The 2D vector hands
 * transforms to GMTransform2d.Apply and uses GMPoint2d arithmetic to produce points along a
 * direction. Normalize changes the instance it is called on and returns the old length. Methods
 * that must leave the original intact, such as GridPointsAlong and UnitPerp, normalize a copy.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace BelviRen.Utilities.BaseGeometry
{
    [Serializable]
    public struct GMVector2d
    {
        public GMVector2d(double i, double j)
            : this()
        {
            I = i;
            J = j;
        }

        public double I { get; set; }

        public double J { get; set; }

        public static readonly GMVector2d XAxis = new GMVector2d(1, 0);

        public static readonly GMVector2d YAxis = new GMVector2d(0, 1);

        /// <summary>
        /// The NaN components act as a "no vector" marker. NaN compares unequal even to itself, so
        /// detect it with double.IsNaN rather than ==.
        /// </summary>
        public static readonly GMVector2d NullVector = new GMVector2d(double.NaN, double.NaN);

        public double Length
        {
            get
            {
                return Math.Sqrt(I * I + J * J);
            }
        }

        public double Rotation
        {
            get
            {
                // Returns the angle from the +X axis in radians, in the range -π to π. For
                // example, (0,1) gives π/2 and (-1,0) gives π.
                return Math.Atan2(J, I);
            }
        }

        public static GMVector2d operator *(double a, GMVector2d b)
        {
            return new GMVector2d(a * b.I, a * b.J);
        }

        public static GMVector2d operator -(GMVector2d v1, GMVector2d v2)
        {
            return new GMVector2d(v1.I - v2.I, v1.J - v2.J);
        }

        public double Dot(GMVector2d other)
        {
            return I * other.I + J * other.J;
        }

        /// <summary>
        /// Divides both components by the current length and returns that length. For example,
        /// (3,4) becomes (0.6,0.8) and the call returns 5. A zero vector gives 0/0, so its
        /// components become NaN.
        /// </summary>
        public double Normalize()
        {
            double retVal = Length;
            I = I / retVal;
            J = J / retVal;
            return retVal;
        }

        public GMVector2d ApplyTransform(GMTransform2d transform)
        {
            return transform.Apply(this);
        }

        /// <summary>
        /// Yields points on the ray from begPt in this direction where the ray crosses grid lines
        /// spaced gw apart on the dominant axis, stopping before distance len. For example, with
        /// direction (0.6,0.8) and gw=2, J dominates and gridLen = 2/0.8 = 2.5, so successive
        /// points are 2.5 apart along the ray and each one steps Y by 2.
        /// </summary>
        public IEnumerable<GMPoint2d> GridPointsAlong(GMPoint2d begPt, double gw, double len)
        {
            // Assigning a struct copies it, so the normalization below leaves the caller's vector
            // unchanged.
            GMVector2d v = this;
            v.Normalize();

            var t = 0.0;
            var gridLen = gw;
            // Stepping along the larger component keeps the divisor at least about 0.707 for a
            // unit vector, which avoids dividing by a zero component.
            if (Math.Abs(v.I) > Math.Abs(v.J))
            {
                // Picks the grid multiple on the side the ray travels toward, so t measures
                // forward distance to the first grid line.
                var closestGw = v.I.Sign() < 0 ? begPt.X.ClosestLowerMultiple(gw) : begPt.X.ClosestHigherMultiple(gw);
                t = Math.Abs(closestGw - begPt.X) / Math.Abs(v.I);
                gridLen = Math.Abs(gw) / Math.Abs(v.I);
            }
            else
            {
                var closestGw = v.J.Sign() < 0 ? begPt.Y.ClosestLowerMultiple(gw) : begPt.Y.ClosestHigherMultiple(gw);
                t = Math.Abs(closestGw - begPt.Y) / Math.Abs(v.J);
                gridLen = Math.Abs(gw) / Math.Abs(v.J);
            }

            double dt = t;
            // Points are produced lazily. If the first crossing t is not less than len, nothing is
            // yielded.
            while (dt < len)
            {
                yield return begPt + (dt * v);
                dt += gridLen;
            }
        }

        public GMVector2d RotateBy(double ang)
        {
            var cosAng = Math.Cos(ang);
            var sinAng = Math.Sin(ang);
            // Counter-clockwise rotation by ang radians. For example, (1,0) rotated by π/2 gives
            // approximately (0,1).
            return new GMVector2d((I) * cosAng - J * sinAng, (I) * sinAng + J * cosAng);
        }

        public static GMVector2d FromPoints(GMPoint2d p1, GMPoint2d p2)
        {
            return new GMVector2d((p2.X - p1.X), (p2.Y - p1.Y));
        }

        public static GMVector2d FromAngle(double angle)
        {
            return XAxis.RotateBy(angle);
        }

        public GMVector2d Perp() // direction is 90 deg counter-clockwise
        {
            // Keeps the length. For example, (3,4) becomes (-4,3).
            return new GMVector2d(-J, I);
        }

        public GMVector2d UnitPerp() // direction is 90 deg counter-clockwise
        {
            // Normalizes the perpendicular, so a zero vector yields NaN components.
            var retVal = Perp();
            retVal.Normalize();
            return retVal;
        }

    }

    //-----------------------------------------------------------------------------//
    [Serializable]
    public struct GMVector3d
    {
        public GMVector3d(double i, double j, double k)
            : this()
        {
            I = i;
            J = j;
            K = k;
        }

        /// <summary>
        /// Treats the point as a position vector from the coordinate origin.
        /// </summary>
        public GMVector3d(GMPoint3d p)
            : this()
        {
            I = p.X;
            J = p.Y;
            K = p.Z;
        }

        public double I { get; set; }

        public double J { get; set; }

        public double K { get; set; }

        public static readonly GMVector3d XAxis = new GMVector3d(1, 0, 0);

        public static readonly GMVector3d YAxis = new GMVector3d(0, 1, 0);

        public static readonly GMVector3d ZAxis = new GMVector3d(0, 0, 1);

        public static readonly GMVector3d NullVector = new GMVector3d(double.NaN, double.NaN, double.NaN);

        public double Length
        {
            get
            {
                return Math.Sqrt(I * I + J * J + K * K);
            }
        }

        public static GMVector3d operator +(GMVector3d a, GMVector3d b)
        {
            return new GMVector3d(a.I + b.I, a.J + b.J, a.K + b.K);
        }

        public static GMVector3d operator *(double a, GMVector3d b)
        {
            return new GMVector3d(a * b.I, a * b.J, a * b.K);
        }

        public double Dot(GMVector3d other)
        {
            return I * other.I + J * other.J + K * other.K;
        }

        /// <summary>
        /// Same in-place scaling as the 2D version. A zero vector becomes NaN in all three
        /// components.
        /// </summary>
        public double Normalize()
        {
            double retVal = Length;
            I = I / retVal;
            J = J / retVal;
            K = K / retVal;
            return retVal;
        }

        /// <summary>
        /// Right-handed cross product. XAxis × YAxis gives i=0, j=0, k=1, which is ZAxis.
        /// </summary>
        public GMVector3d Cross(GMVector3d other)
        {
            double i = J * other.K - K * other.J;
            double j = K * other.I - I * other.K;
            double k = I * other.J - J * other.I;

            return new GMVector3d(i, j, k);
        }

        /// <summary>
        /// Vector pointing from p1 to p2.
        /// </summary>
        public static GMVector3d FromPoints(GMPoint3d p1, GMPoint3d p2)
        {
            return new GMVector3d((p2.X - p1.X), (p2.Y - p1.Y), (p2.Z - p1.Z));
        }
    }
}
