// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.CursorType (see stubs/AutoCAD): no cursor here, kept for the callers.
namespace Autodesk.AutoCAD.EditorInput
{
    public enum CursorType
    {
        NoSpecialCursor = 0,
        Crosshair = 1,
        RectangularCursor = 2,
        RubberBand = 3,
        Invisible = 8
    }
}
