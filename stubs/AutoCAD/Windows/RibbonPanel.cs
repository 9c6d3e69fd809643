// Stand-in for AutoCAD's Autodesk.Windows.RibbonPanel (see stubs/AutoCAD): plain data.
namespace Autodesk.Windows
{
    public class RibbonPanel
    {
        public RibbonPanelSource Source { get; set; }
    }
}
