// Stand-in for AutoCAD's Autodesk.Windows.RibbonTab (see stubs/AutoCAD): plain data.
using System.Collections.ObjectModel;

namespace Autodesk.Windows
{
    public class RibbonTab
    {
        public string Id { get; set; }
        public string Title { get; set; }
        public bool AllowTearOffContextualPanels { get; set; }
        public Collection<RibbonPanel> Panels { get; } = new Collection<RibbonPanel>();
    }
}
