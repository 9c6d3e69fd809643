// Stand-in for SybeTraAppUtils (outside library, not served by any registry): splitting on a text separator.
using System;

namespace SybeTraAppUtils.Strings
{
    public static class StringUtilities
    {
        /// <summary>Splits text at every occurrence of separator, keeping empty parts.</summary>
        public static string[] Split(string text, string separator)
        {
            return text.Split(new[] { separator }, StringSplitOptions.None);
        }
    }
}
