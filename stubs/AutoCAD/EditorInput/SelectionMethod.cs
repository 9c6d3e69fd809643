// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.SelectionMethod (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public enum SelectionMethod
    {
        Unavailable = -1,
        NonGraphical = 0,
        PickPoint = 1,
        Window = 2,
        Crossing = 3,
        Fence = 4,
        SubEntity = 5
    }
}
