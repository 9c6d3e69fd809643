// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptIntegerResult (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptIntegerResult : PromptResult
    {
        internal PromptIntegerResult(PromptStatus status, string stringResult, int value) : base(status, stringResult)
        {
            Value = value;
        }

        public int Value { get; }
    }
}
