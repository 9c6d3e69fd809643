// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.DockSides (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.Windows
{
    [Flags]
    public enum DockSides
    {
        None = 0,
        Left = 1,
        Right = 2,
        Top = 4,
        Bottom = 8
    }
}
