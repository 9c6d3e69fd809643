// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptForEntityEndingEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public delegate void PromptForEntityEndingEventHandler(object sender, PromptForEntityEndingEventArgs e);
}
