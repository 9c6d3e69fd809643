// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.IntegerCollection (see stubs/AutoCAD): a list of integers.
namespace Autodesk.AutoCAD.Geometry
{
    public class IntegerCollection : System.Collections.ObjectModel.Collection<int>
    {
    }
}
