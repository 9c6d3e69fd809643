/*
 * Converts short text codes into enum values: a material type (cut, fill, both or neither) and an
 * area classification (above, below, none or any). Each method sets a default first and only
 * replaces it when the text is an exact, case-sensitive match in its switch. The two methods share
 * no state and can be called in any order.
 */
using System.Windows;

using MoreLinq;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public static class SectionMaterialTableExtensions
    {
        public static SectionMaterialType ToSectionMaterialType(this string type)
        {
            var materialType = SectionMaterialType.Neither;

            // An empty string skips the switch and keeps Neither. The default branch gives the
            // same result for any other unmatched text, such as "c" in lower case or "FC" in
            // reversed order.
            if (type.Length > 0)
            {
                switch (type)
                {
                    case "C":
                        materialType = SectionMaterialType.Cut;
                        break;

                    case "F":
                        materialType = SectionMaterialType.Fill;
                        break;

                    case "CF":
                        materialType = SectionMaterialType.Both;
                        break;

                    default:
                        materialType = SectionMaterialType.Neither;
                        break;
                }
            }
            return materialType;
        }

        public static AreaClassificationType ToAreaClassificationType(this string type)
        {
            var classType = AreaClassificationType.Any;

            // Short and long spellings map to the same value: "A" and "Above" both give Above, and
            // "X", "N" and "None" all give None. Unknown text such as "Up" stays Any.
            if (type.Length > 0)
            {
                switch (type)
                {
                    case "A":
                    case "Above":
                        classType = AreaClassificationType.Above;
                        break;

                    case "B":
                    case "Below":
                        classType = AreaClassificationType.Below;
                        break;

                    case "X":
                    case "N":
                    case "None":
                        classType = AreaClassificationType.None;
                        break;

                    default:
                        classType = AreaClassificationType.Any;
                        break;
                }
            }
            return classType;
        }
    }
}
