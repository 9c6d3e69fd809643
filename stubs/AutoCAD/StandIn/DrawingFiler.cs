// The stand-in's own: reads and writes one object's fields as attributes and child elements of an XML element.
// DBObject.WriteTo/ReadFrom use it for the drawing file, for transaction snapshots and for the host's LIST.
using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;

namespace StandIn
{
    public sealed class DrawingFiler
    {
        public DrawingFiler(XElement element)
        {
            Element = element;
        }

        public XElement Element { get; }

        public bool Has(string name) => Element.Attribute(name) != null;

        public void Write(string name, string value)
        {
            if (value != null) Element.SetAttributeValue(name, value);
        }

        public void Write(string name, double value) => Write(name, Format(value));
        public void Write(string name, int value) => Write(name, value.ToString(CultureInfo.InvariantCulture));
        public void Write(string name, bool value) => Write(name, value ? "true" : "false");
        public void Write(string name, Point3d value) => Write(name, Format(value));
        public void Write(string name, Vector3d value) => Write(name, Format(new Point3d(value.X, value.Y, value.Z)));
        public void Write(string name, Point2d value) => Write(name, Format(value.X) + "," + Format(value.Y));

        public string ReadString(string name, string fallback = null) => (string)Element.Attribute(name) ?? fallback;

        public double ReadDouble(string name, double fallback = 0) =>
            Has(name) ? double.Parse(ReadString(name), CultureInfo.InvariantCulture) : fallback;

        public int ReadInt(string name, int fallback = 0) =>
            Has(name) ? int.Parse(ReadString(name), CultureInfo.InvariantCulture) : fallback;

        public bool ReadBool(string name, bool fallback = false) => Has(name) ? ReadString(name) == "true" : fallback;

        public Point3d ReadPoint3d(string name) => Has(name) ? ParsePoint(ReadString(name)) : Point3d.Origin;

        public Vector3d ReadVector3d(string name, Vector3d fallback)
        {
            if (!Has(name)) return fallback;
            Point3d p = ParsePoint(ReadString(name));
            return new Vector3d(p.X, p.Y, p.Z);
        }

        public Point2d ReadPoint2d(string name)
        {
            Point3d p = ReadPoint3d(name);
            return new Point2d(p.X, p.Y);
        }

        public T ReadEnum<T>(string name, T fallback) where T : struct =>
            Has(name) ? (T)Enum.Parse(typeof(T), ReadString(name)) : fallback;

        public static string Format(double value) => value.ToString("R", CultureInfo.InvariantCulture);
        public static string Format(Point3d p) => Format(p.X) + "," + Format(p.Y) + "," + Format(p.Z);

        /// <summary>"x,y" or "x,y,z" (spaces allowed around the commas).</summary>
        public static Point3d ParsePoint(string text)
        {
            double[] v = text.Split(',').Select(s => double.Parse(s.Trim(), CultureInfo.InvariantCulture)).ToArray();
            if (v.Length < 2 || v.Length > 3) throw new FormatException("not a point: " + text);
            return new Point3d(v[0], v[1], v.Length > 2 ? v[2] : 0);
        }
    }
}
