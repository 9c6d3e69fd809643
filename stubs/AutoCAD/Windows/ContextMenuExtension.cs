// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.ContextMenuExtension (see stubs/AutoCAD): a right-click menu added for
// a class of objects; Popup runs as it opens (the host's CONTEXTMENU command opens it).
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Windows
{
    public class ContextMenuExtension
    {
        public string Title { get; set; }

        public List<MenuItem> MenuItems { get; } = new List<MenuItem>();

        public event EventHandler Popup;

        /// <summary>The stand-in's own: what opening the menu does.</summary>
        internal void OnPopup() => Popup?.Invoke(this, EventArgs.Empty);
    }
}
