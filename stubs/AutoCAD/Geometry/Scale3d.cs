// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Scale3d (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.Geometry
{
    public struct Scale3d
    {
        public Scale3d(double factor) : this(factor, factor, factor) { }

        public Scale3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X { get; }
        public double Y { get; }
        public double Z { get; }

        public override string ToString() => new Point3d(X, Y, Z).ToString();
    }
}
