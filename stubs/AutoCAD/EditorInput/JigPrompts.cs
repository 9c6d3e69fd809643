// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.JigPrompts (see stubs/AutoCAD): each acquisition is one prompt of
// the editor, answered by the next line of the script (a point, a keyword, or Enter when null responses are accepted).
namespace Autodesk.AutoCAD.EditorInput
{
    public class JigPrompts
    {
        private readonly Editor editor;

        internal JigPrompts(Editor editor)
        {
            this.editor = editor;
        }

        /// <summary>The result of the last acquisition, which Editor.Drag returns.</summary>
        internal PromptResult Last { get; private set; }

        public PromptPointResult AcquirePoint(JigPromptPointOptions options)
        {
            var pointOptions = new PromptPointOptions(options.Message)
            {
                AllowNone = (options.UserInputControls & UserInputControls.NullResponseAccepted) != 0,
                AppendKeywordsToMessage = options.AppendKeywordsToMessage,
                UseBasePoint = options.UseBasePoint,
                BasePoint = options.BasePoint
            };
            foreach (Keyword k in options.Keywords) pointOptions.Keywords.Add(k.GlobalName);
            PromptPointResult result = editor.GetPoint(pointOptions);
            Last = result;
            return result;
        }
    }
}
