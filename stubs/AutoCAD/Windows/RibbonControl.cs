// Stand-in for AutoCAD's Autodesk.Windows.RibbonControl (see stubs/AutoCAD): the ribbon's tabs, plain data that the host's
// RIBBON command prints and RIBBONCLICK presses.
using System.Collections.ObjectModel;

namespace Autodesk.Windows
{
    public class RibbonControl
    {
        public Collection<RibbonTab> Tabs { get; } = new Collection<RibbonTab>();
    }
}
