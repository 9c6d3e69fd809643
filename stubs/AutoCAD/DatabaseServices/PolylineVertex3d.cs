// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.PolylineVertex3d (see stubs/AutoCAD).
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class PolylineVertex3d : Vertex
    {
        public PolylineVertex3d() { }

        public PolylineVertex3d(Point3d point)
        {
            Position = point;
        }
    }
}
