// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptDoubleResult (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptDoubleResult : PromptResult
    {
        internal PromptDoubleResult(PromptStatus status, string stringResult, double value) : base(status, stringResult)
        {
            Value = value;
        }

        public double Value { get; }
    }
}
