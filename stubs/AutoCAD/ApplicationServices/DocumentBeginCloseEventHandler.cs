// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentBeginCloseEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public delegate void DocumentBeginCloseEventHandler(object sender, DocumentBeginCloseEventArgs e);
}
