// Stand-in for SybeTraAppUtils (outside library, not served by any registry): text to number conversion.
using System.Globalization;

namespace SybeTraAppUtils.Conversion
{
    public static class ConversionUtils
    {
        /// <summary>Parses a number written with the invariant or the current culture; false (and NaN) when it is not one.</summary>
        public static bool TryParseDouble(this string text, out double value)
        {
            value = double.NaN;
            if (text == null) return false;
            string t = text.Trim();
            if (double.TryParse(t, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out value)) return true;
            if (double.TryParse(t, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out value)) return true;
            value = double.NaN;
            return false;
        }

        /// <summary>The number in text, or NaN when it is not one.</summary>
        public static double ParseDouble(string text)
        {
            double value;
            TryParseDouble(text, out value);
            return value;
        }
    }
}
