// Stand-in for AutoCAD's Autodesk.Windows.RibbonItem (see stubs/AutoCAD): plain data.
using System.Windows.Media;

namespace Autodesk.Windows
{
    public class RibbonItem
    {
        public string Id { get; set; }
        public string Text { get; set; }
        public bool ShowText { get; set; }
        // WPF-typed values sit in object fields, so that the type loads (and the host's scans of this assembly work)
        // without WPF; only a caller of these properties needs it.
        private object image, largeImage;

        public ImageSource Image { get => (ImageSource)image; set => image = value; }
        public ImageSource LargeImage { get => (ImageSource)largeImage; set => largeImage = value; }
        public RibbonItemSize Size { get; set; }
        public object ToolTip { get; set; }
    }
}
