// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PromptOptions (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class PromptOptions
    {
        protected PromptOptions(string message)
        {
            Message = message;
        }

        public string Message { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AppendKeywordsToMessage { get; set; } = true;

        /// <summary>messageAndKeywords like "Pick [Yes/No]", globalKeywords like "Yes No".</summary>
        public void SetMessageAndKeywords(string messageAndKeywords, string globalKeywords)
        {
            Message = messageAndKeywords;
            AppendKeywordsToMessage = false;
            Keywords.Clear();
            foreach (string k in globalKeywords.Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries)) Keywords.Add(k);
        }

        internal string FullMessage => (AppendKeywordsToMessage && Keywords.Count > 0 ? Message + " " + Keywords.GetDisplayString(false) : Message) ?? "";
    }
}
