// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DatabaseSummaryInfoBuilder (see stubs/AutoCAD): file
// properties to set, turned into a DatabaseSummaryInfo for Database.SummaryInfo.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class DatabaseSummaryInfoBuilder
    {
        public string Title { get; set; } = "";
        public string Author { get; set; } = "";
        public string Comments { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Keywords { get; set; } = "";
        public string HyperlinkBase { get; set; } = "";
        public string LastSavedBy { get; set; } = "";
        public string RevisionNumber { get; set; } = "";

        public DatabaseSummaryInfoBuilder() { }

        /// <summary>Starts from a drawing's file properties.</summary>
        public DatabaseSummaryInfoBuilder(DatabaseSummaryInfo info)
        {
            Title = info.Title;
            Author = info.Author;
            Comments = info.Comments;
            Subject = info.Subject;
            Keywords = info.Keywords;
            HyperlinkBase = info.HyperlinkBase;
            LastSavedBy = info.LastSavedBy;
            RevisionNumber = info.RevisionNumber;
        }

        public DatabaseSummaryInfo ToDatabaseSummaryInfo() => new DatabaseSummaryInfo(this);
    }
}
