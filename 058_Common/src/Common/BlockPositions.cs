/*
 * Holds position label strings, grouped into one array of three standard labels and one array of
 * three custom labels, both in upstream, center, downstream order.
 */
namespace Common
{
    public static class BlockPositions
    {
        public const string Center = "Center";
        public const string Upstream = "Upstream";
        public const string Downstream = "Downstream";
        public const string CustomCenter = "Custom Center";
        public const string CustomUpstream = "Custom Upstream";
        public const string CustomDownstream = "Custom Downstream";

        /// <summary>
        /// Center sits at index 1 of both arrays.
        /// </summary>
        public static string[] Positions =
        {
            Upstream, Center, Downstream
        };

        /// <summary>
        /// Entries line up index for index with Positions.
        /// </summary>
        public static string[] CustomPositions =
        {
            CustomUpstream,
            CustomCenter,
            CustomDownstream
        };
    }
}
