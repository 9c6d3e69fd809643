// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.PaletteSet (see stubs/AutoCAD): a floating window with one tab a palette;
// it opens for real (under a script, on Xvfb).
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Autodesk.AutoCAD.Windows
{
    public class PaletteSet : IDisposable
    {
        private readonly Form window = new Form();
        private readonly TabControl tabs = new TabControl { Dock = DockStyle.Fill };

        public PaletteSet(string name, string cmd, Guid toolID)
        {
            Name = name;
            window.Text = name;
            window.Controls.Add(tabs);
        }

        public PaletteSet(string name, Guid toolID) : this(name, null, toolID) { }

        public string Name { get; set; }

        public PaletteSetStyles Style { get; set; }

        public Size MinimumSize
        {
            get => window.MinimumSize;
            set => window.MinimumSize = value;
        }

        public Point Location
        {
            get => window.Location;
            set => window.Location = value;
        }

        public Size Size
        {
            get => window.Size;
            set => window.Size = value;
        }

        public bool Visible
        {
            get => window.Visible;
            set => window.Visible = value;
        }

        /// <summary>Adds the control as a new tab (palette) named name.</summary>
        public void Add(string name, Control control)
        {
            var page = new TabPage(name);
            control.Dock = DockStyle.Fill;
            page.Controls.Add(control);
            tabs.TabPages.Add(page);
        }
    
        public DockSides DockEnabled { get; set; }

        /// <summary>Adds a WPF element as a palette; Mono has no WPF, so this is where a run stops.</summary>
        public void AddVisual(string name, System.Windows.Media.Visual control) =>
            Add(name, new Panel());

        /// <summary>Brings the palette (tab) at that index to the front.</summary>
        public void Activate(int index)
        {
            tabs.SelectedIndex = index;
            Visible = true;
        }

        /// <summary>Closes the window for good.</summary>
        public void Dispose() => window.Dispose();
    }
}
