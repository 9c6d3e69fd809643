// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentExtension (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class DocumentExtension
    {
        public static void CloseAndDiscard(this Document document) => Application.DocumentManager.Close(document);

        public static void CloseAndSave(this Document document, string fileName)
        {
            document.Database.SaveAs(fileName, DatabaseServices.DwgVersion.Current);
            Application.DocumentManager.Close(document);
        }
    }
}
