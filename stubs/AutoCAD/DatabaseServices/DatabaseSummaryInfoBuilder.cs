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

        public DatabaseSummaryInfo ToDatabaseSummaryInfo() => new DatabaseSummaryInfo(this);
    }
}
