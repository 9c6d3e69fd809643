// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.IconType (see stubs/AutoCAD): the icon of a bubble window.
namespace Autodesk.AutoCAD.Windows
{
    public enum IconType
    {
        None,
        Information,
        Warning,
        Critical
    }
}
