// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.MenuItem (see stubs/AutoCAD): an item of a right-click menu.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Windows
{
    public class MenuItem
    {
        public MenuItem(string text)
        {
            Text = text;
        }

        public string Text { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Visible { get; set; } = true;
        public bool Checked { get; set; }
        public List<MenuItem> MenuItems { get; } = new List<MenuItem>();

        public event EventHandler Click;

        /// <summary>The stand-in's own: what choosing the item does.</summary>
        internal void OnClick() => Click?.Invoke(this, EventArgs.Empty);
    }
}
