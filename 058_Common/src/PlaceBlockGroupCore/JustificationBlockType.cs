/*
 * Reports which justification block options the user has saved by checking whether the
 * userJustificationCell setting text contains each block name, ignoring case. Each property reads
 * the setting again on every access.
 */
using System;

namespace PlaceBlockGroupCore
{
    public static class JustificationBlockType
    {
        public static class Names
        {
            public const string Upstream = "Upstream Block";
            public const string Center = "Center Block";
            public const string Downstream = "Downstream Block";

            public static readonly string[] All = { Upstream, Center, Downstream };
        }

        public static bool IsUpstreamBlock => ContainsBlockType(Names.Upstream);
        public static bool IsCenterBlock => ContainsBlockType(Names.Center);
        public static bool IsDownstreamBlock => ContainsBlockType(Names.Downstream);

        /// <summary>
        /// A null setting gives false. Because this is a substring test, a setting that holds
        /// several names makes several properties true at once.
        /// </summary>
        private static bool ContainsBlockType(string value) => Properties.Settings.Default.userJustificationCell?.Contains(value, StringComparison.OrdinalIgnoreCase) == true;
    }
}
