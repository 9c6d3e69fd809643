// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Spline (see stubs/AutoCAD): a curve through its fit points,
// measured along the straight pieces between them (no smoothing). In the drawing file:
//   <Spline fitPoints="0,0,0 10,5,0 20,0,0" />
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Spline : Curve
    {
        private List<Point3d> fitPoints = new List<Point3d>();

        public Spline() { }

        public Spline(Point3dCollection fitPoints, int order, double fitTolerance)
        {
            this.fitPoints = fitPoints.Cast<Point3d>().ToList();
        }

        public int NumFitPoints => fitPoints.Count;

        public Point3d GetFitPointAt(int index) => fitPoints[index];

        /// <summary>A polyline through the fit points (at the first point's elevation).</summary>
        public Curve ToPolyline()
        {
            var pline = new Polyline { Elevation = fitPoints.Count > 0 ? fitPoints[0].Z : 0 };
            foreach (Point3d p in fitPoints) pline.AddVertexAt(pline.NumberOfVertices, new Point2d(p.X, p.Y), 0, 0, 0);
            return pline;
        }

        internal override IList<Segment> Segments() =>
            fitPoints.Zip(fitPoints.Skip(1), (a, b) => (Segment)new LineSegment(a, b)).ToList();

        public override void TransformBy(Matrix3d transform)
        {
            fitPoints = fitPoints.Select(p => transform * p).ToList();
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("fitPoints", string.Join(" ", fitPoints.Select(DrawingFiler.Format)));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            fitPoints = filer.ReadString("fitPoints", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries)
                .Select(DrawingFiler.ParsePoint).ToList();
        }
    }
}
