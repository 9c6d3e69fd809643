using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelneVel
{
    /// <summary>
    /// What the palette's tabs share.
    /// </summary>
    public static class ToolboxCommon
    {
        /// <summary>
        /// Colours a step's label: green when the step is done, red when it needs the user. The
        /// property path names the colour that changes ("Foreground.Color" or "Background.Color").
        /// </summary>
        public static void HighlightStep(UIElement element, string propertyPath, bool ok)
        {
            Brush brush = new SolidColorBrush(ok ? Colors.Green : Colors.Red);
            bool background = propertyPath.StartsWith("Background");
            if (element is Control control)
            {
                if (background) control.Background = brush;
                else control.Foreground = brush;
            }
            else if (element is TextBlock text)
            {
                if (background) text.Background = brush;
                else text.Foreground = brush;
            }
        }
    }
}
