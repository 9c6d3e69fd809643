// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.TrayItemBubbleWindow (see stubs/AutoCAD): a notification shown from a tray
// item (see TrayItem.ShowBubbleWindow); it is printed, not shown, so it is never closed.
namespace Autodesk.AutoCAD.Windows
{
    public class TrayItemBubbleWindow
    {
        public string Title { get; set; } = "";
        public string Text { get; set; } = "";
        public string Text2 { get; set; } = "";
        public IconType IconType { get; set; }

        public event TrayItemBubbleWindowClosedEventHandler Closed;
    }
}
