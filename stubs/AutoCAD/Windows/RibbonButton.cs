// Stand-in for AutoCAD's Autodesk.Windows.RibbonButton (see stubs/AutoCAD): plain data; the host's RIBBONCLICK hands the
// button to its CommandHandler, as a click on the ribbon does.
using System.Windows.Controls;

namespace Autodesk.Windows
{
    public class RibbonButton : RibbonCommandItem
    {
        private int orientation; // Horizontal; an int field: see RibbonItem

        public Orientation Orientation { get => (Orientation)orientation; set => orientation = (int)value; }
    }
}
