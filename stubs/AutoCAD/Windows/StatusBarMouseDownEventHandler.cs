// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.StatusBarMouseDownEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.Windows
{
    public delegate void StatusBarMouseDownEventHandler(object sender, StatusBarMouseDownEventArgs e);
}
