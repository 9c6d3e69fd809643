// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.TinSurface (see stubs/Civil3D): a triangulated surface, the
// elevation of a point found on the plane of the triangle it falls in. In the drawing file:
//   <TinSurface name="EG" points="0,0,100 10,0,101 0,10,99" triangles="0,1,2" />
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class TinSurface : Surface
    {
        private List<Point3d> points = new List<Point3d>();
        private List<int[]> triangles = new List<int[]>();

        public override double FindElevationAtXY(double x, double y)
        {
            foreach (int[] t in triangles)
            {
                Point3d a = points[t[0]], b = points[t[1]], c = points[t[2]];
                double den = (b.Y - c.Y) * (a.X - c.X) + (c.X - b.X) * (a.Y - c.Y);
                if (System.Math.Abs(den) < 1e-12) continue;
                double u = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / den;
                double v = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / den;
                if (u >= -1e-9 && v >= -1e-9 && u + v <= 1 + 1e-9) return u * a.Z + v * b.Z + (1 - u - v) * c.Z;
            }
            throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "point " + x + "," + y + " is outside surface " + Name);
        }

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("points", string.Join(" ", points.Select(DrawingFiler.Format)));
            filer.Write("triangles", string.Join(" ", triangles.Select(t => string.Join(",", t))));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            points = filer.ReadString("points", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries).Select(DrawingFiler.ParsePoint).ToList();
            triangles = filer.ReadString("triangles", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries)
                .Select(t => t.Split(',').Select(int.Parse).ToArray()).ToList();
        }
    }
}
