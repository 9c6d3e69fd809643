// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptResult (see stubs/AutoCAD): StringResult holds the keyword or text.
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string stringResult)
        {
            Status = status;
            StringResult = stringResult;
        }

        public PromptStatus Status { get; }
        public string StringResult { get; }
    }
}
