// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Spline (see stubs/AutoCAD): a smooth curve through its fit points
// (a Catmull-Rom curve, 16 chords a span, in the stand-in) in a plane parallel to XY; parameter i + t on span i.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Spline : Curve
    {
        private const int ChordsPerSpan = 16;
        private List<Point3d> fitPoints = new List<Point3d>();

        public Spline() { }

        public Spline(Point3dCollection fitPoints, int order, double fitTolerance)
        {
            this.fitPoints = fitPoints.Cast<Point3d>().ToList();
        }

        public int NumFitPoints => fitPoints.Count;

        public Point3d GetFitPointAt(int index) => fitPoints[index];

        /// <summary>The point at t on the span from fit point i to i + 1.</summary>
        private Point3d At(int i, double t)
        {
            Point3d p0 = fitPoints[System.Math.Max(i - 1, 0)], p1 = fitPoints[i], p2 = fitPoints[i + 1], p3 = fitPoints[System.Math.Min(i + 2, fitPoints.Count - 1)];
            double t2 = t * t, t3 = t2 * t;
            Vector3d v = p0.GetAsVector() * (-t3 + 2 * t2 - t) + p1.GetAsVector() * (3 * t3 - 5 * t2 + 2) +
                         p2.GetAsVector() * (-3 * t3 + 4 * t2 + t) + p3.GetAsVector() * (t3 - t2);
            return Point3d.Origin + v / 2;
        }

        internal override IList<Segment> Segments()
        {
            var segments = new List<Segment>();
            for (int i = 0; i + 1 < fitPoints.Count; i++)
                for (int k = 0; k < ChordsPerSpan; k++)
                    segments.Add(new LineSegment(At(i, (double)k / ChordsPerSpan), At(i, (double)(k + 1) / ChordsPerSpan)));
            return segments;
        }

        internal override double ParamOf(int i, double t) => (i + t) / ChordsPerSpan;

        /// <summary>A polyline through the ends of the spline's chords (at the first fit point's elevation).</summary>
        public Curve ToPolyline()
        {
            var pline = new Polyline { Elevation = fitPoints.Count > 0 ? fitPoints[0].Z : 0 };
            IList<Segment> chords = Segments();
            foreach (Point3d p in chords.Select(c => c.PointAt(0)).Concat(chords.Skip(chords.Count - 1).Select(c => c.PointAt(1))))
                pline.AddVertexAt(pline.NumberOfVertices, new Point2d(p.X, p.Y), 0, 0, 0);
            return pline;
        }

        public override void TransformBy(Matrix3d transform) => fitPoints = fitPoints.Select(p => transform * p).ToList();

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("spline through " + string.Join(" ", fitPoints.Select(p => p.ToString())));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("fitPoints", string.Join(" ", fitPoints.Select(DrawingFiler.Format)));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            fitPoints = filer.ReadString("fitPoints", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries).Select(DrawingFiler.ParsePoint).ToList();
        }
    }
}
