// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.PointMonitorEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.EditorInput
{
    public delegate void PointMonitorEventHandler(object sender, PointMonitorEventArgs e);
}
