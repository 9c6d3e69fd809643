// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.JigPromptOptions (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class JigPromptOptions : PromptOptions
    {
        protected JigPromptOptions() : base("") { }

        protected JigPromptOptions(string message) : base(message) { }

        public UserInputControls UserInputControls { get; set; }
        public CursorType Cursor { get; set; }
    }
}
