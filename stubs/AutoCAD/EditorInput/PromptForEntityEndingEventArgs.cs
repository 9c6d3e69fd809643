// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptForEntityEndingEventArgs (see stubs/AutoCAD): the ending
// entity prompt's result, which ReplaceSelectedObject swaps for another object.
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptForEntityEndingEventArgs : System.EventArgs
    {
        internal PromptForEntityEndingEventArgs(PromptEntityResult result)
        {
            Result = result;
        }

        public PromptEntityResult Result { get; private set; }

        public void ReplaceSelectedObject(SelectedObject value) =>
            Result = new PromptEntityResult(Result.Status, Result.StringResult, value.ObjectId, Result.PickedPoint);
    }
}
