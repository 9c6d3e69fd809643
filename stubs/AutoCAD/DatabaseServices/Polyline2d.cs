// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Polyline2d (see stubs/AutoCAD): segments through Vertex2d
// objects at the polyline's Elevation, each straight or an arc by its start vertex's bulge.
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Polyline2d : VertexPolyline<Vertex2d>
    {
        public Polyline2d() { }

        public Polyline2d(Poly2dType type, Point3dCollection vertices, double elevation, bool closed, double startWidth, double endWidth, DoubleCollection bulges)
        {
            PolyType = type;
            Elevation = elevation;
            Closed = closed;
            for (int i = 0; i < vertices.Count; i++)
                Append(new Vertex2d(vertices[i], bulges != null && i < bulges.Count ? bulges[i] : 0, startWidth, endWidth, 0));
        }

        public Poly2dType PolyType { get; set; }
        public double Elevation { get; set; }

        public ObjectId AppendVertex(Vertex2d vertexToAppend) => Append(vertexToAppend);

        internal override Segment SegmentFrom(Vertex2d from, Vertex2d to) =>
            Segment.FromBulge(new Point3d(from.Position.X, from.Position.Y, Elevation), new Point3d(to.Position.X, to.Position.Y, Elevation), from.Bulge);

        internal override System.Collections.Generic.IEnumerable<Entity> ExplodedParts() => Chain.Pieces(this);

        internal override Curve WithSegments(System.Collections.Generic.IList<Segment> segments) =>
            new Polyline2d(PolyType, new Point3dCollection(Chain.Points(segments).ToArray()), Elevation, false, 0, 0, Chain.Bulges(segments));

        /// <summary>A one-segment polyline extends like its line or arc.</summary>
        internal override bool Extendable => Segments().Count == 1;

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Elevation != 0) filer.Write("elevation", Elevation);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Elevation = filer.ReadDouble("elevation");
        }
    }
}
