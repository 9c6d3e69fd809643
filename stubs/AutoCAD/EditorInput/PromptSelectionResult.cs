// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptSelectionResult (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptSelectionResult : PromptResult
    {
        internal PromptSelectionResult(PromptStatus status, string stringResult, SelectionSet value) : base(status, stringResult)
        {
            Value = value;
        }

        public SelectionSet Value { get; }
    }
}
