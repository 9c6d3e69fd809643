// Stand-in for AutoCAD's Autodesk.Windows.RibbonFlowPanel (see stubs/AutoCAD): a group of items, plain data.
using System.Collections.ObjectModel;

namespace Autodesk.Windows
{
    public class RibbonFlowPanel : RibbonItem
    {
        public Collection<RibbonItem> Items { get; } = new Collection<RibbonItem>();
    }
}
