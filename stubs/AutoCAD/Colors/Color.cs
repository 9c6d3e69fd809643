// Stand-in for AutoCAD's Autodesk.AutoCAD.Colors.Color (see stubs/AutoCAD): ByLayer, ByBlock, an index (ACI) or RGB.
using System;
using System.Globalization;

namespace Autodesk.AutoCAD.Colors
{
    public sealed class Color
    {
        /// <summary>ByLayer.</summary>
        public Color() : this(ColorMethod.ByLayer, 256, 0, 0, 0) { }

        private Color(ColorMethod method, short index, byte red, byte green, byte blue)
        {
            ColorMethod = method;
            ColorIndex = index;
            Red = red;
            Green = green;
            Blue = blue;
        }

        public ColorMethod ColorMethod { get; }

        /// <summary>256 ByLayer, 0 ByBlock, 1-255 an index; an RGB colour has none (-1).</summary>
        public short ColorIndex { get; }

        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }

        public bool IsByLayer => ColorMethod == ColorMethod.ByLayer;
        public bool IsByBlock => ColorMethod == ColorMethod.ByBlock;
        public bool IsByAci => ColorMethod == ColorMethod.ByAci;
        public bool IsByColor => ColorMethod == ColorMethod.ByColor;

        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex)
        {
            if (colorMethod == ColorMethod.ByLayer || colorIndex == 256) return new Color(ColorMethod.ByLayer, 256, 0, 0, 0);
            if (colorMethod == ColorMethod.ByBlock || colorIndex == 0) return new Color(ColorMethod.ByBlock, 0, 0, 0, 0);
            if (colorIndex < 0 || colorIndex > 256) throw new ArgumentOutOfRangeException(nameof(colorIndex));
            return new Color(ColorMethod.ByAci, colorIndex, 0, 0, 0);
        }

        public static Color FromRgb(byte red, byte green, byte blue) => new Color(ColorMethod.ByColor, -1, red, green, blue);

        public static Color FromColor(System.Drawing.Color color) => FromRgb(color.R, color.G, color.B);

        public string ColorNameForDisplay => ToString();

        /// <summary>"BYLAYER", "BYBLOCK", the index, or "r,g,b" (the drawing file's form too).</summary>
        public override string ToString() =>
            IsByLayer ? "BYLAYER" : IsByBlock ? "BYBLOCK" : IsByAci ? ColorIndex.ToString(CultureInfo.InvariantCulture) : Red + "," + Green + "," + Blue;

        internal static Color Parse(string text)
        {
            if (text.Equals("BYLAYER", StringComparison.OrdinalIgnoreCase)) return FromColorIndex(ColorMethod.ByLayer, 256);
            if (text.Equals("BYBLOCK", StringComparison.OrdinalIgnoreCase)) return FromColorIndex(ColorMethod.ByBlock, 0);
            string[] rgb = text.Split(',');
            if (rgb.Length == 3) return FromRgb(byte.Parse(rgb[0]), byte.Parse(rgb[1]), byte.Parse(rgb[2]));
            return FromColorIndex(ColorMethod.ByAci, short.Parse(text, CultureInfo.InvariantCulture));
        }

        public override bool Equals(object obj) => obj is Color c && c.ToString() == ToString();
        public override int GetHashCode() => ToString().GetHashCode();
    }
}
