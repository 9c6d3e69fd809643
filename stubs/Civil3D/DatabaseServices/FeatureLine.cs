// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.FeatureLine (see stubs/Civil3D): a 3D line through its points. In
// the drawing file:
//   <FeatureLine name="Toe" style="Standard" points="0,20,100 50,22,101 100,20,102" />   (baseCurve="2B": see Land.FeatureLine)
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public class FeatureLine : Autodesk.Civil.Land.DatabaseServices.FeatureLine
    {
        private List<Point3d> points = new List<Point3d>();

        /// <summary>A spline through the feature line's points (a new object, not in the drawing).</summary>
        public Spline Spline => new Spline(new Point3dCollection(points.ToArray()), 3, 0);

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
