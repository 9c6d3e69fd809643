// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.FeatureLine (see stubs/Civil3D): a 3D line through its points,
// measured along its straight pieces. In the drawing file: <FeatureLine name="FL1" points="0,0,100 50,0,101" />
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class FeatureLine : Entity
    {
        private List<Point3d> points = new List<Point3d>();

        public Point3dCollection GetPoints() => new Point3dCollection(points.ToArray());

        protected override Curve PathCurve => new Polyline3d(Poly3dType.SimplePoly, GetPoints(), false);

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
            filer.Write("points", string.Join(" ", points.Select(DrawingFiler.Format)));
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
            points = filer.ReadString("points", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries).Select(DrawingFiler.ParsePoint).ToList();
        }
    }
}
