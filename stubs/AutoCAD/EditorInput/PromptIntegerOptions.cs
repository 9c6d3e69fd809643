// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptIntegerOptions (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptIntegerOptions : PromptOptions
    {
        public PromptIntegerOptions(string message) : base(message) { }

        public bool AllowNone { get; set; }
        public bool AllowZero { get; set; } = true;
        public bool AllowNegative { get; set; } = true;
        public int DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
        public int LowerLimit { get; set; } = int.MinValue;
        public int UpperLimit { get; set; } = int.MaxValue;
    }
}
