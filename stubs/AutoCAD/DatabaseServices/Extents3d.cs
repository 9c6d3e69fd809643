// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Extents3d (see stubs/AutoCAD).
using System;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>As AutoCAD's, a value type with no constructor of its own without arguments: new Extents3d() holds the origin
    /// as its minimum and maximum, so a point or box added to it is joined to the origin.</summary>
    public struct Extents3d
    {
        public Extents3d(Point3d min, Point3d max)
        {
            MinPoint = min;
            MaxPoint = max;
        }

        public Point3d MinPoint { get; private set; }
        public Point3d MaxPoint { get; private set; }

        public void AddPoint(Point3d p)
        {
            MinPoint = new Point3d(Math.Min(MinPoint.X, p.X), Math.Min(MinPoint.Y, p.Y), Math.Min(MinPoint.Z, p.Z));
            MaxPoint = new Point3d(Math.Max(MaxPoint.X, p.X), Math.Max(MaxPoint.Y, p.Y), Math.Max(MaxPoint.Z, p.Z));
        }

        public void AddExtents(Extents3d other)
        {
            AddPoint(other.MinPoint);
            AddPoint(other.MaxPoint);
        }

        /// <summary>The box around the eight transformed corners.</summary>
        public void TransformBy(Matrix3d transform)
        {
            Point3d a = MinPoint, b = MaxPoint;
            var box = new Extents3d(transform * a, transform * a);
            foreach (double x in new[] { a.X, b.X })
                foreach (double y in new[] { a.Y, b.Y })
                    foreach (double z in new[] { a.Z, b.Z })
                        box.AddPoint(transform * new Point3d(x, y, z));
            MinPoint = box.MinPoint;
            MaxPoint = box.MaxPoint;
        }

        public override string ToString() => "(" + MinPoint + "," + MaxPoint + ")";
    }
}
