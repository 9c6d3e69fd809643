using System.Collections.Generic;
using System.Text;

namespace BelviRen.Utilities
{
    /// <summary>
    /// Tests, conversions and splits on strings.
    /// </summary>
    public static class StringExtensions
    {
        public static bool IsNullOrWhitespace(this string s)
        {
            return string.IsNullOrWhiteSpace(s);
        }

        public static bool IsNullOrEmpty(this string s)
        {
            return string.IsNullOrEmpty(s);
        }


        /// <summary>The integer in the text, or defaultValue when it is not one.</summary>
        public static int TryParseToInt(this string s, int defaultValue)
        {
            int value;
            return int.TryParse((s ?? string.Empty).Trim(), out value) ? value : defaultValue;
        }

        /// <summary>Splits at every occurrence of the separator, taken literally: "a||b" on "||" gives a, b.</summary>
        public static string[] SplitByRegex(this string s, string separator)
        {
            return SybeTraAppUtils.Strings.StringUtilities.SplitByRegex(s, separator);
        }

        /// <summary>
        /// The words of the text, split on white space except inside double quotes; the quotes are
        /// removed: a "b c" d gives a, b c, d.
        /// </summary>
        public static IEnumerable<string> GetTokensSplitOnSpacesUnlessInQuotes(this string s)
        {
            List<string> tokens = new List<string>();
            StringBuilder current = new StringBuilder();
            bool inQuotes = false, hasToken = false;
            foreach (char c in s ?? string.Empty)
            {
                if (c == '"') { inQuotes = !inQuotes; hasToken = true; }
                else if (char.IsWhiteSpace(c) && !inQuotes)
                {
                    if (hasToken) tokens.Add(current.ToString());
                    current.Length = 0;
                    hasToken = false;
                }
                else { current.Append(c); hasToken = true; }
            }
            if (hasToken) tokens.Add(current.ToString());
            return tokens;
        }
    }
}
