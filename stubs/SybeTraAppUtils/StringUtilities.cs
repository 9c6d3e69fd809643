// Stand-in for SybeTraAppUtils (outside library, not served by any registry): splitting on a text separator.
using System;
using System.Text.RegularExpressions;

namespace SybeTraAppUtils.Strings
{
    public static class StringUtilities
    {
        /// <summary>Splits text at every occurrence of separator, keeping empty parts.</summary>
        public static string[] Split(this string text, string separator)
        {
            return text.Split(new[] { separator }, StringSplitOptions.None);
        }

        /// <summary>The same split, the separator taken literally even where it holds regex characters ("||").</summary>
        public static string[] SplitByRegex(this string text, string separator)
        {
            return Regex.Split(text, Regex.Escape(separator));
        }
    }
}
