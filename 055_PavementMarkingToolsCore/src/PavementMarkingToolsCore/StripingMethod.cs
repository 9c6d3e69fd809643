/*
 * Tells which striping method is selected by checking whether Settings userStripingMethod contains
 * a given method name, ignoring case; a null setting makes every check false. Because this is a
 * substring test, "freeform line" sets IsFreeformLine but not IsFreeformArc or IsFreeformStripe.
 */
using System;
using PavementMarkingToolsCore.Properties;

namespace PavementMarkingToolsCore
{
    public static class StripingMethod
    {
        public static class Names
        {
            public const string Alignment = "Alignment";
            public const string EntityPoints = "Entity Points";
            public const string FreeformStripe = "Freeform Stripe";
            public const string FreeformLine = "Freeform Line";
            public const string FreeformArc = "Freeform Arc";
            public const string Perpendicular = "Perpendicular";

            /// <summary>
            /// All lists Entity Points first, an order that differs from the order in which the
            /// constants are declared above.
            /// </summary>
            public static readonly string[] All = new[]
            {
                EntityPoints,
                Alignment,
                FreeformLine,
                FreeformArc,
                FreeformStripe,
                Perpendicular
            };
        }

        public static bool IsAlignment => ContainsStripingMethod(Names.Alignment);

        public static bool IsEntityPoints => ContainsStripingMethod(Names.EntityPoints);

        public static bool IsFreeformStripe => ContainsStripingMethod(Names.FreeformStripe);

        public static bool IsFreeformLine => ContainsStripingMethod(Names.FreeformLine);

        public static bool IsFreeformArc => ContainsStripingMethod(Names.FreeformArc);

        public static bool IsPerpendicular => ContainsStripingMethod(Names.Perpendicular);

        private static bool ContainsStripingMethod(string value)
        {
            return Settings.Default.userStripingMethod?.Contains(
                value,
                StringComparison.OrdinalIgnoreCase) ?? false;
        }
    }
}
