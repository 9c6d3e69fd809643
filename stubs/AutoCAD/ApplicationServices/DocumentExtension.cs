// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentExtension (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class DocumentExtension
    {
        /// <summary>The document's COM object (AcadDocument).</summary>
        public static object GetAcadDocument(this Document document) => new Interop.AcadDocument(document);

        public static void CloseAndDiscard(this Document document) => Application.DocumentManager.Close(document);

        public static void CloseAndSave(this Document document, string fileName)
        {
            document.Database.SaveAs(fileName, DatabaseServices.DwgVersion.Current);
            Application.DocumentManager.Close(document);
        }
    }
}
