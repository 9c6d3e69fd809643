// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.CommandEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public delegate void CommandEventHandler(object sender, CommandEventArgs e);
}
