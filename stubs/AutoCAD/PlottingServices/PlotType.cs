// Stand-in for AutoCAD's Autodesk.AutoCAD.PlottingServices (see stubs/AutoCAD): holds the namespace that 014 imports (no
// part plots).
namespace Autodesk.AutoCAD.PlottingServices
{
    public enum PlotType
    {
        Display,
        Extents,
        Limits,
        View,
        Window,
        Layout
    }
}
