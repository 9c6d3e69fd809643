// Stand-in for AutoCAD's COM Autodesk.AutoCAD.Interop.AcadDocument (see stubs/AutoCAD), as Document.GetAcadDocument gives
// it: Save writes the drawing to its file.
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.Interop
{
    public class AcadDocument
    {
        private readonly Document document;

        internal AcadDocument(Document document)
        {
            this.document = document;
        }

        public void Save() => document.Database.SaveAs(document.Name, DwgVersion.Current);
    }
}
