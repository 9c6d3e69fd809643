// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.JigPrompts (see stubs/AutoCAD): each acquire takes the script's next
// line (a point; an empty line is Enter, accepted when the options allow a null response).
namespace Autodesk.AutoCAD.EditorInput
{
    public class JigPrompts
    {
        private readonly Editor editor;

        internal JigPrompts(Editor editor)
        {
            this.editor = editor;
        }

        internal PromptStatus Status { get; private set; } = PromptStatus.Cancel;

        public PromptPointResult AcquirePoint(JigPromptPointOptions options)
        {
            PromptPointResult result = editor.GetPoint(new PromptPointOptions(options.Message)
            {
                AllowNone = (options.UserInputControls & UserInputControls.NullResponseAccepted) != 0
            });
            Status = result.Status;
            return result;
        }
    }
}
