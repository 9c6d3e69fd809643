// Stand-in for WPF's System.Windows.Window (Mono has no PresentationFramework): the type, its place and its showing and
// hiding as plain values (no window opens), so that code that moves, shows and closes windows runs (026's hover and
// message windows).
namespace System.Windows
{
    public class Window : System.Windows.Controls.ContentControl
    {
        public double Left { get; set; }

        public double Top { get; set; }

        public void Show() => Visibility = Visibility.Visible;

        public void Hide() => Visibility = Visibility.Hidden;

        public void Close() => Visibility = Visibility.Collapsed;
    }
}
