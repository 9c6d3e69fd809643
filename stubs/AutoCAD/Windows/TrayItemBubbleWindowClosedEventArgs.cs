// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.TrayItemBubbleWindowClosedEventArgs (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.Windows
{
    public class TrayItemBubbleWindowClosedEventArgs : EventArgs
    {
    }
}
