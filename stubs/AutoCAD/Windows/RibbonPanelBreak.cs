// Stand-in for AutoCAD's Autodesk.Windows.RibbonPanelBreak (see stubs/AutoCAD): items after it sit in the slide-out part.
namespace Autodesk.Windows
{
    public class RibbonPanelBreak : RibbonItem
    {
    }
}
