// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptDoubleOptions (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptDoubleOptions : PromptOptions
    {
        public PromptDoubleOptions(string message) : base(message) { }

        public bool AllowNone { get; set; }
        public bool AllowZero { get; set; } = true;
        public bool AllowNegative { get; set; } = true;
        public double DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
        public double LowerLimit { get; set; } = double.MinValue;
        public double UpperLimit { get; set; } = double.MaxValue;
    }
}
