// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.DoubleCollection (see stubs/AutoCAD).
using System.Collections.ObjectModel;

namespace Autodesk.AutoCAD.Geometry
{
    public class DoubleCollection : Collection<double>
    {
    }
}
