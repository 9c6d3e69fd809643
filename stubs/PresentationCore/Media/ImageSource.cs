// Stand-in for WPF's System.Windows.Media.ImageSource (Mono has no PresentationCore): an image.
namespace System.Windows.Media
{
    public abstract class ImageSource
    {
    }
}
