// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.StatusBar (see stubs/AutoCAD): the application's status bar and its tray
// items. Nothing is drawn; Update prints the tray items that are visible.
using System.Collections.Generic;
using System.Linq;
using StandIn;

namespace Autodesk.AutoCAD.Windows
{
    public class StatusBar
    {
        public List<TrayItem> TrayItems { get; } = new List<TrayItem>();

        public void Update()
        {
            foreach (TrayItem item in TrayItems.Where(t => t.Visible))
                CommandLine.Write("\n[Tray] " + item.ToolTipText + (item.Enabled ? "" : " (disabled)"));
        }
    }
}
