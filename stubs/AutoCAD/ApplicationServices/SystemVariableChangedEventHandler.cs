// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.SystemVariableChangedEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public delegate void SystemVariableChangedEventHandler(object sender, SystemVariableChangedEventArgs e);
}
