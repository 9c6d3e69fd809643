// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public delegate void ObjectEventHandler(object sender, ObjectEventArgs e);
}
