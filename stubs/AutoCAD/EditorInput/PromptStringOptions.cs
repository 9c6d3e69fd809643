// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptStringOptions (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string message) : base(message) { }

        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; } = "";
        public bool UseDefaultValue { get; set; }
    }
}
