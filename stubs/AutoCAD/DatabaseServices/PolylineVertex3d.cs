// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.PolylineVertex3d (see stubs/AutoCAD): one vertex of a Polyline3d,
// made resident (owned by the polyline) when the polyline's vertex ids are enumerated.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class PolylineVertex3d : Vertex
    {
        public PolylineVertex3d() { }

        public PolylineVertex3d(Point3d position)
        {
            Position = position;
        }

        public Point3d Position { get; set; }
    }
}
