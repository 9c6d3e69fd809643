/*
 * Derives stripe spacing from saved user settings, and reports whether separation and diverge
 * placement are each set to dynamic mode.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using Exception = System.Exception;

using System;

namespace PavementMarkingToolsCore
{
    public static class StripeUtility
    {
        private const double PointTolerance = 50;

        /// <summary>
        /// True only for an exact, case-sensitive match of the stored mode text; any other value
        /// means false.
        /// </summary>
        public static bool SeparationMethodDynamicPlacement => Properties.Settings.Default.userSeparationMode == "Dynamic Placement";
        public static bool DivergeMethodDynamicPlacement => Properties.Settings.Default.userDivergeMode == "Dynamic Placement";

        /// <summary>
        /// Returns 0 when requested. With inside justification it returns only the first spacing.
        /// Otherwise it adds spacing00 to the spacing of each enabled stripe; in equal-distance
        /// mode, stripes 02 to 05 add spacing00 instead, while stripe 01 always adds its own
        /// spacing. For example, with spacing00 = 4, stripe01 on with a spacing of 6, and stripe02
        /// on in equal mode, the sum is 4 + 6 + 4 = 14.
        /// </summary>
        internal static double InitialStripeSpacing(bool noInitialStripeSpacing)
        {
            if (noInitialStripeSpacing)
                return 0;
            if (StripingJustification.IsInside)
                return Properties.Settings.Default.userStripeSpacing00;

            double result = Properties.Settings.Default.userStripeSpacing00;

            if (Properties.Settings.Default.userStripe01)
                result += Properties.Settings.Default.userStripeSpacing01;
            if (Properties.Settings.Default.userStripe02)
                result += Properties.Settings.Default.userMakeAllDistancesEqual ? Properties.Settings.Default.userStripeSpacing00 : Properties.Settings.Default.userStripeSpacing02;
            if (Properties.Settings.Default.userStripe03)
                result += Properties.Settings.Default.userMakeAllDistancesEqual ? Properties.Settings.Default.userStripeSpacing00 : Properties.Settings.Default.userStripeSpacing03;
            if (Properties.Settings.Default.userStripe04)
                result += Properties.Settings.Default.userMakeAllDistancesEqual ? Properties.Settings.Default.userStripeSpacing00 : Properties.Settings.Default.userStripeSpacing04;
            if (Properties.Settings.Default.userStripe05)
                result += Properties.Settings.Default.userMakeAllDistancesEqual ? Properties.Settings.Default.userStripeSpacing00 : Properties.Settings.Default.userStripeSpacing05;

            // Center justification averages spacing00 with the sum; with the numbers above that is
            // (4 + 14) / 2 = 9.
            if (StripingJustification.IsCenter) return (Properties.Settings.Default.userStripeSpacing00 + result) / 2.0;

            return result;
        }
    }
}
