// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptForEntityEndingEventArgs (see stubs/AutoCAD): a handler may put
// another object in place of the one picked.
using System;

namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptForEntityEndingEventArgs : EventArgs
    {
        internal PromptForEntityEndingEventArgs(PromptEntityResult result)
        {
            Result = result;
        }

        public PromptEntityResult Result { get; }
        internal SelectedObject Replacement { get; private set; }

        public void ReplaceSelectedObject(SelectedObject newValue) => Replacement = newValue;
    }
}
