// Stand-in for AutoCAD's Autodesk.Windows.RibbonCommandItem (see stubs/AutoCAD): an item that runs a command when pressed.
using System;
using System.Windows.Input;

namespace Autodesk.Windows
{
    public class RibbonCommandItem : RibbonItem
    {
        public object CommandParameter { get; set; }
        public ICommand CommandHandler { get; set; }
        public Uri HelpSource { get; set; }
        public string HelpTopic { get; set; }
    }
}
