// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptKeywordOptions (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public class PromptKeywordOptions : PromptOptions
    {
        public PromptKeywordOptions(string message) : base(message) { }

        public PromptKeywordOptions(string messageAndKeywords, string globalKeywords) : base(messageAndKeywords)
        {
            SetMessageAndKeywords(messageAndKeywords, globalKeywords);
        }

        public bool AllowNone { get; set; }
    
        public bool AllowArbitraryInput { get; set; }
    }
}
