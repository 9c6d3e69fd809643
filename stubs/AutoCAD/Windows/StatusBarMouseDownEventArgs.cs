// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.StatusBarMouseDownEventArgs (see stubs/AutoCAD): where and with which
// button a tray item was pressed.
using System;
using System.Windows.Forms;

namespace Autodesk.AutoCAD.Windows
{
    public class StatusBarMouseDownEventArgs : EventArgs
    {
        public StatusBarMouseDownEventArgs(MouseButtons button, int x, int y)
        {
            Button = button;
            X = x;
            Y = y;
        }

        public MouseButtons Button { get; }
        public int X { get; }
        public int Y { get; }
    }
}
