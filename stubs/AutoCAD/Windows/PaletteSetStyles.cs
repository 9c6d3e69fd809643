// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.PaletteSetStyles (see stubs/AutoCAD).
using System;

namespace Autodesk.AutoCAD.Windows
{
    [Flags]
    public enum PaletteSetStyles
    {
        ShowPropertiesMenu = 0x2,
        ShowAutoHideButton = 0x4,
        ShowCloseButton = 0x8,
        NameEditable = 0x10,
    }
}
