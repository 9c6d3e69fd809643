/*
 * Reports which striping justification the user chose by searching the saved Settings
 * userJustification text for each of the three names, ignoring case. A null setting makes all
 * three false, and a value such as "center" makes IsCenter true.
 */
using System;
using PavementMarkingToolsCore.Properties;

namespace PavementMarkingToolsCore
{
    public static class StripingJustification
    {
        public static class Names
        {
            public const string Inside = "Inside";
            public const string Center = "Center";
            public const string Outside = "Outside";

            public static readonly string[] All = new[]
            {
                Inside,
                Center,
                Outside
            };
        }
        public static bool IsInside => ContainsStripingJustification(Names.Inside);

        public static bool IsCenter => ContainsStripingJustification(Names.Center);

        public static bool IsOutside => ContainsStripingJustification(Names.Outside);

        private static bool ContainsStripingJustification(string value)
        {
            return Settings.Default.userJustification?.Contains(
                value,
                StringComparison.OrdinalIgnoreCase) ?? false;
        }
    }
}
