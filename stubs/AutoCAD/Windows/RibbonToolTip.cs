// Stand-in for AutoCAD's Autodesk.Windows.RibbonToolTip (see stubs/AutoCAD): plain data.
using System;
using System.Windows.Media;

namespace Autodesk.Windows
{
    public class RibbonToolTip
    {
        public string Title { get; set; }
        public string Command { get; set; }
        public object Content { get; set; }
        public object ExpandedContent { get; set; }
        private object expandedImage, image; // object fields: see RibbonItem

        public ImageSource ExpandedImage { get => (ImageSource)expandedImage; set => expandedImage = value; }
        public Uri ExpandedVideo { get; set; }
        public Uri HelpSource { get; set; }
        public string HelpTopic { get; set; }
        public ImageSource Image { get => (ImageSource)image; set => image = value; }
        public bool IsHelpEnabled { get; set; }
    }
}
