// Stand-in for WPF's System.Windows.Media.Imaging.BitmapSource (Mono has no PresentationCore).
namespace System.Windows.Media.Imaging
{
    public abstract class BitmapSource : ImageSource
    {
        public int PixelWidth { get; protected set; }
        public int PixelHeight { get; protected set; }
    }
}
