/*
 * Reports which justification edge options the user has saved by checking whether the
 * userJustificationEdge setting text contains each edge name, ignoring case. Each property reads
 * the setting again on every access.
 */
using System;

namespace PlaceBlockGroupCore
{
    public static class JustificationEdgeType
    {
        public static class Names
        {
            public const string Upstream = "Upstream Edge";
            public const string Origin = "Origin";
            public const string Downstream = "Downstream Edge";

            public static readonly string[] All = { Upstream, Origin, Downstream };
        }

        public static bool IsUpstreamEdge => ContainsEdgeType(Names.Upstream);
        public static bool IsOrigin => ContainsEdgeType(Names.Origin);
        public static bool IsDownstreamEdge => ContainsEdgeType(Names.Downstream);

        /// <summary>
        /// A null setting gives false. A setting containing both "Origin" and an edge name makes
        /// both properties true.
        /// </summary>
        private static bool ContainsEdgeType(string value) => Properties.Settings.Default.userJustificationEdge?.Contains(value, StringComparison.OrdinalIgnoreCase) == true;
    }
}
