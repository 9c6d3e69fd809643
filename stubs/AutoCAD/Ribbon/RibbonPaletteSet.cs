// Stand-in for AutoCAD's Autodesk.AutoCAD.Ribbon.RibbonPaletteSet (see stubs/AutoCAD): holds the ribbon.
using Autodesk.Windows;

namespace Autodesk.AutoCAD.Ribbon
{
    public class RibbonPaletteSet
    {
        public RibbonControl RibbonControl { get; } = new RibbonControl();
    }
}
