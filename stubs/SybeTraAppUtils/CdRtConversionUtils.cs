// Stand-in for CdRtAppUtils, the older name of SybeTraAppUtils (outside library, not served by any registry).
namespace CdRtAppUtils.Conversion
{
    public static class ConversionUtils
    {
        public static bool TryParseDouble(string text, out double value)
        {
            return SybeTraAppUtils.Conversion.ConversionUtils.TryParseDouble(text, out value);
        }

        public static double ParseDouble(string text)
        {
            return SybeTraAppUtils.Conversion.ConversionUtils.ParseDouble(text);
        }
    }
}
