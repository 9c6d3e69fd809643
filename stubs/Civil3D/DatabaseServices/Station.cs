// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Station (see stubs/Civil3D): a station of an alignment, its raw
// value and its plan point.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public class Station
    {
        public double RawStation { get; set; }
        public Point3d Location { get; set; }
    }
}
