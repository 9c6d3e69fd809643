// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Point2dCollection (see stubs/AutoCAD).
using System.Collections.ObjectModel;

namespace Autodesk.AutoCAD.Geometry
{
    public class Point2dCollection : Collection<Point2d>
    {
    }
}
