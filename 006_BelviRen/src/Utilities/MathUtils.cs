namespace BelviRen.Utilities
{
    /// <summary>
    /// Comparisons within a tolerance, and snapping of values to a grid.
    /// </summary>
    public static class MathUtils
    {
        public const double DefaultTolerance = 1e-8;

        public static bool FuzzyEquals(double a, double b, double tolerance = DefaultTolerance)
        {
            if (double.IsNaN(a) || double.IsNaN(b)) return false;
            return a == b || System.Math.Abs(a - b) <= tolerance;
        }

        public static bool FuzzyEquals(System.Windows.Vector a, System.Windows.Vector b, double tolerance = DefaultTolerance)
        {
            return FuzzyEquals(a.X, b.X, tolerance) && FuzzyEquals(a.Y, b.Y, tolerance);
        }

        /// <summary>-1, 0 or 1; values within tolerance of zero give 0.</summary>
        public static double Sign(double value, double tolerance)
        {
            if (System.Math.Abs(value) <= tolerance) return 0;
            return value < 0 ? -1 : 1;
        }

        /// <summary>The lower-left coordinate of the grid cell of width gridWidth that holds value.</summary>
        public static double LLCoordinate(double value, double gridWidth)
        {
            return System.Math.Floor(value / gridWidth) * gridWidth;
        }

        /// <summary>value snapped up to a multiple of gridWidth (1.2 with width 0.5 gives 1.5).</summary>
        public static double ClosestHigherFactor(double value, double gridWidth)
        {
            return ClosestHigherMultiple(value, gridWidth);
        }

        public static double ClosestHigherMultiple(double value, double multiple)
        {
            return System.Math.Ceiling(value / multiple) * multiple;
        }

        public static double ClosestLowerMultiple(double value, double multiple)
        {
            return System.Math.Floor(value / multiple) * multiple;
        }
    }
}
