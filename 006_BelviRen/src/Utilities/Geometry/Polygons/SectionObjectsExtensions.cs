/*
 * Holds the delimiter constants for name and code filters, and a helper that splits a
 * comma-separated code string into its individual codes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

using BelviRen.Extensions;

namespace BelviRen.Utilities.Geometry.Polygons
{
    #region Symbol Definitions

    public class QueryExtensionSymbols
    {
        public const string NameFilterDelimiter = "|";
        public const string CodesFilterDelimiter = "|";
        public const string CodesValueDelimiter = ",";
    }

    #endregion

    #region Extensions

    public static class SectionObjectsExtensions
    {
        #region Internal Methods

        internal static IEnumerable<string> SplitCodeString(this string codeString)
        {
            // A null input is treated as empty. Blank entries are dropped, but entries are not
            // trimmed, so "A,, B, " yields "A" and " B". The result is lazy and is evaluated only
            // when enumerated.
            var cStrings = (codeString ?? "").Split(",".ToCharArray())
                                             .Where(s => !s.IsNullOrWhitespace());

            return cStrings;
        }

        #endregion

    }
    #endregion
}
