// Stand-in for WPF's System.Windows.Controls.Image (Mono has no PresentationFramework): the image source it holds, so
// that signatures naming it resolve at run time and its source can be read back. It draws nothing.
namespace System.Windows.Controls
{
    public class Image
    {
        public System.Windows.Media.ImageSource Source { get; set; }
    }
}
