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
            throw new PointNotOnEntityException("point " + x + "," + y + " is outside surface " + Name);
        }

        /// <summary>The surface along a plan line from a to b: at each end on the surface and where the line crosses a triangle
        /// edge, the part of the way (0 to 1) and the elevation, in order.</summary>
        internal List<KeyValuePair<double, double>> Sample(Point2d a, Point2d b)
        {
            var ts = new List<double> { 0, 1 };
            foreach (int[] t in triangles)
                for (int i = 0; i < 3; i++)
                {
                    Point3d p = points[t[i]], q = points[t[(i + 1) % 3]];
                    double dx = b.X - a.X, dy = b.Y - a.Y, ex = q.X - p.X, ey = q.Y - p.Y;
                    double den = dx * ey - dy * ex;
                    if (System.Math.Abs(den) < 1e-12) continue;
                    double u = ((p.X - a.X) * ey - (p.Y - a.Y) * ex) / den, v = ((p.X - a.X) * dy - (p.Y - a.Y) * dx) / den;
                    if (u >= 0 && u <= 1 && v >= -1e-9 && v <= 1 + 1e-9) ts.Add(u);
                }
            var samples = new List<KeyValuePair<double, double>>();
            foreach (double u in ts.OrderBy(u => u))
            {
                if (samples.Count > 0 && u - samples[samples.Count - 1].Key < 1e-9) continue;
                try
                {
                    samples.Add(new KeyValuePair<double, double>(u, FindElevationAtXY(a.X + (b.X - a.X) * u, a.Y + (b.Y - a.Y) * u)));
                }
                catch (Autodesk.AutoCAD.Runtime.Exception)
                {
                }
            }
            return samples;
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
