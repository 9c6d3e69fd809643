// Stand-in for AutoCAD's Autodesk.AutoCAD.Windows.PaletteSet (see stubs/AutoCAD): a dockable window of palettes. The host
// has no window frame to dock into; the set keeps its palettes, size and visibility, and says on the command line when it
// is shown.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using StandIn;

namespace Autodesk.AutoCAD.Windows
{
    public class PaletteSet
    {
        private bool visible;

        public PaletteSet(string name, Guid toolId)
        {
            Name = name;
            Id = toolId;
        }

        public string Name { get; set; }
        public Guid Id { get; }
        public Size MinimumSize { get; set; }
        public Size Size { get; set; }
        public Point Location { get; set; }
        public PaletteSetStyles Style { get; set; }

        /// <summary>The palettes added, by name, each a WinForms control.</summary>
        public List<KeyValuePair<string, Control>> Palettes { get; } = new List<KeyValuePair<string, Control>>();

        public bool Visible
        {
            get => visible;
            set
            {
                if (value && !visible) CommandLine.Write("\nPalette set \"" + Name + "\" shown (" + Palettes.Count + " palette(s)).");
                visible = value;
            }
        }

        public void Add(string name, Control control) => Palettes.Add(new KeyValuePair<string, Control>(name, control));
    }
}
