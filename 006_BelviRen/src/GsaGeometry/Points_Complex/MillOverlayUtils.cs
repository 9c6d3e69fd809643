/*
 * Tests whether a double lies between two bounds given in either order, with both ends included.
 */
using System;
using System.Linq;
using MideLia.InfraUtils;
using System.Collections.Concurrent;

using SybeTraAppUtils.GeometryUtils;

namespace BelviRen.GsaGeometry.Points_Complex {
    static class MillOverlayUtils {

        public static bool IsInRange(this double val, double limit0, double limit1) {
            // Ordering the limits first lets callers pass them reversed, so 5.0.IsInRange(10, 0)
            // is true; a NaN argument makes it false.
            double min = Math.Min(limit0, limit1);
            double max = Math.Max(limit0, limit1);
            return min <= val && val <= max;
        }






    }
}
