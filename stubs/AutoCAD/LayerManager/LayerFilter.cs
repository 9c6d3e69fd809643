// Stand-in for AutoCAD's Autodesk.AutoCAD.LayerManager.LayerFilter (see stubs/AutoCAD): parts import the namespace only.
namespace Autodesk.AutoCAD.LayerManager
{
    public class LayerFilter
    {
    }
}
