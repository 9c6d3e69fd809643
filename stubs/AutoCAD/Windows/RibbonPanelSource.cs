// Stand-in for AutoCAD's Autodesk.Windows.RibbonPanelSource (see stubs/AutoCAD): plain data.
using System.Collections.ObjectModel;

namespace Autodesk.Windows
{
    public class RibbonPanelSource
    {
        public string Title { get; set; }
        public Collection<RibbonItem> Items { get; } = new Collection<RibbonItem>();
    }
}
