/*
 * Reports which spacing style the saved user setting names, by a case-insensitive substring search
 * for each style name; Names holds the six names and an array of them.
 */
using System;

namespace PlaceBlockGroupCore
{
    public static class SpacingStyle
    {
        public static bool IsOnce => ContainsSpacingStyle(Names.Once);
        public static bool IsIncrement => ContainsSpacingStyle(Names.Increment);
        public static bool IsEndPoints => ContainsSpacingStyle(Names.EndPoints);
        public static bool IsEven => ContainsSpacingStyle(Names.Even);
        public static bool IsMaxSpacing => ContainsSpacingStyle(Names.MaxSpacing);
        public static bool IsVertex => ContainsSpacingStyle(Names.EachVertex);

        private static bool ContainsSpacingStyle(string value)
        {
            // A null setting makes every flag false. A value such as "max spacing" sets
            // IsMaxSpacing, and a setting that holds more than one name sets several flags at
            // once.
            return Properties.Settings.Default.userSpacingStyle?.Contains(value, StringComparison.OrdinalIgnoreCase) == true;
        }

        public static class Names
        {
            public const string Increment = "Increment";
            public const string Once = "Once";
            public const string Even = "Even";
            public const string MaxSpacing = "Max Spacing";
            public const string EndPoints = "End Points";
            public const string EachVertex = "Each Vertex";

            public static readonly string[] All = {
                Increment, Once, Even, MaxSpacing, EndPoints, EachVertex
            };
        }
    }
}
