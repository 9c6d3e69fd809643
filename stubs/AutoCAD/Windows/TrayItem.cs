// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.TrayItem (see stubs/AutoCAD): an icon in the status bar tray. A bubble
// window it shows is printed on the command line. The host's TRAYCLICK presses it (OnMouseDown).
using System.Drawing;
using StandIn;

namespace Autodesk.AutoCAD.Windows
{
    public class TrayItem
    {
        public string ToolTipText { get; set; } = "";
        public Icon Icon { get; set; }
        public bool Visible { get; set; }
        public bool Enabled { get; set; }

        public event StatusBarMouseDownEventHandler MouseDown;

        public void OnMouseDown(StatusBarMouseDownEventArgs e) => MouseDown?.Invoke(this, e);

        public void ShowBubbleWindow(TrayItemBubbleWindow bubble)
        {
            CommandLine.Write("\n[Bubble] " + bubble.Title + ": " + bubble.Text + (string.IsNullOrEmpty(bubble.Text2) ? "" : " / " + bubble.Text2));
        }
    }
}
