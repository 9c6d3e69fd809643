/*
 * Reports which angle mode the saved userAngleType setting names, using a case-insensitive
 * substring test against three fixed names; a null setting gives false for all three.
 */
using System;
using System.Linq;

using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;

using Common;


namespace PlaceBlockGroupCore
{
    public static class AngleType
    {
        public static bool IsAbsolute => ContainsAngleType(Names.Absolute);
        public static bool IsRelative => ContainsAngleType(Names.Relative);
        public static bool IsPerpendicular => ContainsAngleType(Names.Perpendicular);

        private static bool ContainsAngleType(string value)
        {
            // This is a substring test, not equality, so a setting holding several names makes
            // more than one flag true.
            return Properties.Settings.Default.userAngleType?.Contains(value, StringComparison.OrdinalIgnoreCase) ?? false;
        }

        public static class Names
        {
            /// <summary>
            /// nameof makes each constant equal its own identifier, e.g. Absolute holds the text
            /// Absolute.
            /// </summary>
            public const string Absolute = nameof(Absolute);
            public const string Perpendicular = nameof(Perpendicular);
            public const string Relative = nameof(Relative);
            public static readonly string[] All = { Absolute, Perpendicular, Relative };
        }
    }

   
}
