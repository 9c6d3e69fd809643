// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.CircularArc3d (see stubs/AutoCAD): the arc through three points;
// coincident or collinear points throw, as in AutoCAD.
using System;

namespace Autodesk.AutoCAD.Geometry
{
    public class CircularArc3d
    {
        public CircularArc3d(Point3d startPoint, Point3d pointOnArc, Point3d endPoint)
        {
            Vector3d a = pointOnArc - startPoint, b = endPoint - startPoint;
            Vector3d normal = a.CrossProduct(b);
            if (normal.Length <= Tolerance.Global.EqualVector) throw new ArgumentException("the points are coincident or collinear");
            // circumcentre: start + (|a|²(b×n) + |b|²(n×a)) / (2|n|²)
            Vector3d toCenter = (b.CrossProduct(normal) * a.LengthSqrd + normal.CrossProduct(a) * b.LengthSqrd) / (2 * normal.LengthSqrd);
            Center = startPoint + toCenter;
            Radius = toCenter.Length;
            Normal = normal.GetNormal();
        }

        public Point3d Center { get; }
        public double Radius { get; }
        public Vector3d Normal { get; }
    }
}
