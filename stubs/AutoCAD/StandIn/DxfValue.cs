// The stand-in's own: the value kind of each DXF group code, for XData, Xrecords and selection filters in the drawing file.
using System;
using System.Globalization;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace StandIn
{
    internal static class DxfValue
    {
        private static bool In(int code, int from, int to) => code >= from && code <= to;

        private static bool IsPoint(int code) => In(code, 10, 39) || In(code, 110, 139) || In(code, 210, 239) || In(code, 1010, 1039);
        private static bool IsReal(int code) => In(code, 40, 59) || In(code, 140, 149) || In(code, 460, 469) || In(code, 1040, 1042);
        private static bool IsShort(int code) => In(code, 60, 79) || In(code, 170, 179) || In(code, 270, 289) || In(code, 370, 389) || In(code, 400, 409) || code == 1070;
        private static bool IsInt(int code) => In(code, 90, 99) || In(code, 420, 429) || In(code, 440, 459) || code == 1071;
        private static bool IsBool(int code) => In(code, 290, 299);
        private static bool IsId(int code) => In(code, 330, 369) || In(code, 390, 399);

        public static string Format(TypedValue v)
        {
            switch (v.Value)
            {
                case null: return "";
                case Point3d p: return DrawingFiler.Format(p);
                case Point2d p: return DrawingFiler.Format(p.X) + "," + DrawingFiler.Format(p.Y);
                case double d: return DrawingFiler.Format(d);
                case ObjectId id: return id.Handle.ToString();
                case bool b: return b ? "true" : "false";
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                default: return v.Value.ToString();
            }
        }

        public static TypedValue Parse(int code, string text, Database db)
        {
            object value;
            if (IsPoint(code)) value = DrawingFiler.ParsePoint(text);
            else if (IsReal(code)) value = double.Parse(text, CultureInfo.InvariantCulture);
            else if (IsShort(code)) value = short.Parse(text, CultureInfo.InvariantCulture);
            else if (IsInt(code)) value = int.Parse(text, CultureInfo.InvariantCulture);
            else if (IsBool(code)) value = text == "true" || text == "1";
            else if (IsId(code)) value = db == null ? ObjectId.Null : db.GetObjectId(false, new Handle(Convert.ToInt64(text, 16)), 0);
            else value = text;
            return new TypedValue(code, value);
        }
    }
}
