// Stand-in for AutoCAD's Autodesk.Windows.RibbonItemSize (see stubs/AutoCAD).
namespace Autodesk.Windows
{
    public enum RibbonItemSize
    {
        Standard,
        Large
    }
}
