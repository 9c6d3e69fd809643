// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.Window (see stubs/AutoCAD): the application's main window, a hidden
// WinForms form here, made when first asked for (a menu shown on it opens for real under Xvfb).
using System;

namespace Autodesk.AutoCAD.Windows
{
    public class Window
    {
        private System.Windows.Forms.Form form;

        public IntPtr Handle => (form ?? (form = new System.Windows.Forms.Form())).Handle;
    }
}
