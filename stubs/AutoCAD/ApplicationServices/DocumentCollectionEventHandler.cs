// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);
}
