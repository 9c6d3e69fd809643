// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Polyline2d (see stubs/AutoCAD): a simple 2D polyline kept as its
// vertex points and bulges (no vertex objects, no curve fitting); its parameter is the vertex index plus the fraction of the
// segment after it.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Polyline2d : Curve
    {
        private List<Point3d> points = new List<Point3d>();
        private List<double> bulges = new List<double>();

        public Polyline2d() { }

        public Polyline2d(Poly2dType type, Point3dCollection vertices, double elevation, bool closed, double startWidth, double endWidth, DoubleCollection bulges)
        {
            PolyType = type;
            Elevation = elevation;
            Closed = closed;
            points = vertices.Select(p => new Point3d(p.X, p.Y, elevation)).ToList();
            this.bulges = points.Select((p, i) => bulges != null && i < bulges.Count ? bulges[i] : 0).ToList();
        }

        public Poly2dType PolyType { get; set; }
        public double Elevation { get; set; }
        public new bool Closed { get; set; }
        public double Length => Segments().Sum(s => s.Length);

        internal override IList<Segment> Segments() => Chain.Of(points, bulges, Closed);

        /// <summary>A one-segment polyline extends like its line or arc.</summary>
        internal override bool Extendable => Segments().Count == 1;

        internal override Curve WithSegments(IList<Segment> segments) =>
            new Polyline2d(PolyType, new Point3dCollection(Chain.Points(segments).ToArray()), Elevation, false, 0, 0, Chain.Bulges(segments));

        public override void TransformBy(Matrix3d transform) => points = points.Select(p => transform * p).ToList();

        protected internal override bool SubWorldDraw(WorldDraw wd) => Chain.Draw(wd, Segments());

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Closed) filer.Write("closed", true);
            for (int i = 0; i < points.Count; i++)
            {
                var f = new DrawingFiler(new XElement("vertex"));
                f.Write("at", points[i]);
                if (bulges[i] != 0) f.Write("bulge", bulges[i]);
                filer.Element.Add(f.Element);
            }
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Closed = filer.ReadBool("closed");
            List<DrawingFiler> vertices = filer.Element.Elements("vertex").Select(e => new DrawingFiler(e)).ToList();
            points = vertices.Select(f => f.ReadPoint3d("at")).ToList();
            bulges = vertices.Select(f => f.ReadDouble("bulge")).ToList();
        }
    }
}
