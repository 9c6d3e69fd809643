// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentCollectionExtension (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public static class DocumentCollectionExtension
    {
        public static Document Open(this DocumentCollection documents, string fileName, bool forReadOnly) => documents.Open(fileName);

        public static Document Open(this DocumentCollection documents, string fileName) => documents.Open(fileName);

        public static Document Add(this DocumentCollection documents, string templateFileName) => documents.New();
    }
}
