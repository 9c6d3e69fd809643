// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectErasedEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public delegate void ObjectErasedEventHandler(object sender, ObjectErasedEventArgs e);
}
