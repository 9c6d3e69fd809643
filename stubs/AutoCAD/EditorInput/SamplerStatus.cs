// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.SamplerStatus (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public enum SamplerStatus
    {
        OK = 0,
        NoChange = 1,
        Cancel = 2
    }
}
