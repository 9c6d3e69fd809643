/*
 * A value type for a 2D transform about a pivot. A point is taken relative to Origin, scaled per
 * axis by ScaleBy, rotated counter-clockwise by RotateBy radians, then shifted by TranslateBy.
 * Vectors skip the Origin and TranslateBy steps because they carry only direction and magnitude.
 * The static factories start from Identity and override chosen components through object
 * initializers.
 */
using System;

namespace BelviRen.Utilities.BaseGeometry
{
    [Serializable]
    public struct GMTransform2d
    {
        public GMTransform2d(GMPoint2d origin, double rotate, GMPoint2d scale, GMPoint2d translate)
            : this()
        {
            Origin = new GMPoint2d(origin);
            TranslateBy = new GMPoint2d(translate);
            ScaleBy = new GMPoint2d(scale);
            RotateBy = rotate;
        }

        public GMTransform2d(GMTransform2d other)
            : this(other.Origin, other.RotateBy, other.ScaleBy, other.TranslateBy)
        {
        }

        public GMPoint2d Apply(GMPoint2d pt)
        {
            // When RotateBy.FuzzyEquals(0) holds, sin and cos are fixed at exactly 0 and 1 instead
            // of being computed.
            bool xformIsNull = RotateBy.FuzzyEquals(0);
            double sin = xformIsNull ? 0 : Math.Sin(RotateBy);
            double cos = xformIsNull ? 1 : Math.Cos(RotateBy);
            var wx = pt.X - Origin.X;
            var wy = pt.Y - Origin.Y;

            // Scaling happens in the unrotated frame and rotation comes after it. For example,
            // Origin (1,1), ScaleBy (2,2), RotateBy π/2, TranslateBy (10,0) and pt (2,1) give
            // wx=1, wy=0, so the result is about (10,2).
            var tx = (wx * ScaleBy.X * cos) - (wy * ScaleBy.Y * sin) + TranslateBy.X;
            var ty = (wx * ScaleBy.X * sin) + (wy * ScaleBy.Y * cos) + TranslateBy.Y;

            return new GMPoint2d(tx, ty);
        }

        public GMVector2d Apply(GMVector2d vec)
        {
            bool xformIsNull = RotateBy.FuzzyEquals(0);
            double sin = xformIsNull ? 0 : Math.Sin(RotateBy);
            double cos = xformIsNull ? 1 : Math.Cos(RotateBy);

            // The same scale-then-rotate step as for points, with no pivot subtraction and no
            // translation.
            var tx = (vec.I * ScaleBy.X * cos) - (vec.J * ScaleBy.Y * sin);
            var ty = (vec.I * ScaleBy.X * sin) + (vec.J * ScaleBy.Y * cos);

            return new GMVector2d(tx, ty);
        }

        /// <summary>
        /// Combines the two transforms component by component. Rotations add, scales multiply
        /// through GMPoint2d's operator, translations add, and the origin is mapped through other.
        /// When other.IsNull() holds, this transform is returned as is.
        /// </summary>
        public GMTransform2d Concatenate(GMTransform2d other)
        {
            if (other.IsNull())
            {
                return this;
            }
            else
            {
                return new GMTransform2d(Origin.ApplyTransform(other),
                    RotateBy + other.RotateBy, ScaleBy * other.ScaleBy, TranslateBy + other.TranslateBy);
            }
        }

        public static readonly GMTransform2d Identity = new GMTransform2d(GMPoint2d.Origin, 0, GMPoint2d.UnitScale, GMPoint2d.Origin);

        public static GMTransform2d OriginTransform(GMPoint2d origin)
        {
            // Copying Identity first means every component not named in the initializer keeps its
            // identity value.
            return new GMTransform2d(Identity) { Origin = origin };
        }

        public static GMTransform2d RotateTransform(double rotation)
        {
            return new GMTransform2d(Identity) { RotateBy = rotation };
        }

        public static GMTransform2d ScaleTransform(GMPoint2d scale)
        {
            return new GMTransform2d(Identity) { ScaleBy = scale };
        }

        public static GMTransform2d TranslateTransform(GMPoint2d translate)
        {
            return new GMTransform2d(Identity) { TranslateBy = translate };
        }

        public static GMTransform2d ORTTransform(GMPoint2d origin, double rotate, GMPoint2d translate)
        {
            return new GMTransform2d(Identity) { Origin = origin, RotateBy = rotate, TranslateBy = translate };
        }

        public GMPoint2d Origin { get; set; }

        public GMPoint2d TranslateBy { get; set; }
        public GMPoint2d ScaleBy { get; set; }

        /// <summary>
        /// Angle in radians. Positive values rotate counter-clockwise under the Apply formulas.
        /// </summary>
        public double RotateBy { get; set; }
    }
}
