// Stand-in for WPF's System.Windows.Media.ImageSource (Mono has no PresentationCore): an image's size.
namespace System.Windows.Media
{
    public abstract class ImageSource
    {
        public virtual double Width { get; protected set; }
        public virtual double Height { get; protected set; }
    }
}
