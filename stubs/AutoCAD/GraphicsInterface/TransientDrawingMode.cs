// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.TransientDrawingMode (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.GraphicsInterface
{
    public enum TransientDrawingMode
    {
        DirectShortTerm = 0,
        Highlight = 1,
        DirectTopmost = 2,
        Main = 3,
        Contrast = 4
    }
}
