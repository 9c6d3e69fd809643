// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Polyline3d (see stubs/AutoCAD): straight segments through
// PolylineVertex3d objects.
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Polyline3d : VertexPolyline<PolylineVertex3d>
    {
        public Polyline3d() { }

        public Polyline3d(Poly3dType type, Point3dCollection vertices, bool closed)
        {
            PolyType = type;
            Closed = closed;
            foreach (Point3d p in vertices) Append(new PolylineVertex3d(p));
        }

        public Poly3dType PolyType { get; set; }

        public ObjectId AppendVertex(PolylineVertex3d vertexToAppend) => Append(vertexToAppend);

        internal override Segment SegmentFrom(PolylineVertex3d from, PolylineVertex3d to) => new LineSegment(from.Position, to.Position);
    }
}
