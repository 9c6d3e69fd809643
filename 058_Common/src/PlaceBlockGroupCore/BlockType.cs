using System;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// Whether each position holds a standard (pay item database) or a custom (library) block, read from the
    /// CenterBlockType, UpstreamBlockType and DownstreamBlockType settings ("Standard" or "Custom") the form writes.
    /// </summary>
    public static class BlockType
    {
        public static bool IsCenterStandard => Contains(Properties.Settings.Default.CenterBlockType, "Standard");
        public static bool IsCenterCustom => Contains(Properties.Settings.Default.CenterBlockType, "Custom");
        public static bool IsUpstreamStandard => Contains(Properties.Settings.Default.UpstreamBlockType, "Standard");
        public static bool IsUpstreamCustom => Contains(Properties.Settings.Default.UpstreamBlockType, "Custom");
        public static bool IsDownstreamStandard => Contains(Properties.Settings.Default.DownstreamBlockType, "Standard");
        public static bool IsDownstreamCustom => Contains(Properties.Settings.Default.DownstreamBlockType, "Custom");

        private static bool Contains(string setting, string value) => setting?.Contains(value, StringComparison.OrdinalIgnoreCase) == true;
    }
}
