// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptStatus (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus
    {
        Cancel = -5002,
        Error = -5001,
        Keyword = -5005,
        None = 5000,
        OK = 5100,
        Modeless = 5027,
        Other = 5028
    }
}
