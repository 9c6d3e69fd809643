// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.TrayItemBubbleWindowClosedEventHandler (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.Windows
{
    public delegate void TrayItemBubbleWindowClosedEventHandler(object sender, TrayItemBubbleWindowClosedEventArgs e);
}
