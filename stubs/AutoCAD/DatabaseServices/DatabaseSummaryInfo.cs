// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DatabaseSummaryInfo (see stubs/AutoCAD): a drawing's file
// properties as read from it; Database.SummaryInfo keeps them in the drawing's header.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class DatabaseSummaryInfo
    {
        internal DatabaseSummaryInfo(DatabaseSummaryInfoBuilder builder)
        {
            Title = builder.Title;
            Author = builder.Author;
            Comments = builder.Comments;
            Subject = builder.Subject;
            Keywords = builder.Keywords;
            HyperlinkBase = builder.HyperlinkBase;
            LastSavedBy = builder.LastSavedBy;
            RevisionNumber = builder.RevisionNumber;
        }

        public string Title { get; }
        public string Author { get; }
        public string Comments { get; }
        public string Subject { get; }
        public string Keywords { get; }
        public string HyperlinkBase { get; }
        public string LastSavedBy { get; }
        public string RevisionNumber { get; }
    }
}
