// Stand-in for AutoCAD's Autodesk.AutoCAD.Ribbon.RibbonServices (see stubs/AutoCAD): the host shows its ribbon from the start.
namespace Autodesk.AutoCAD.Ribbon
{
    public static class RibbonServices
    {
        public static RibbonPaletteSet RibbonPaletteSet { get; } = new RibbonPaletteSet();
    }
}
