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
        public ImageSource ExpandedImage { get; set; }
        public Uri ExpandedVideo { get; set; }
        public Uri HelpSource { get; set; }
        public string HelpTopic { get; set; }
        public ImageSource Image { get; set; }
        public bool IsHelpEnabled { get; set; }
    }
}
