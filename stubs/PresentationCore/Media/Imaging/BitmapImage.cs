// Stand-in for WPF's System.Windows.Media.Imaging.BitmapImage (Mono has no PresentationCore): EndInit reads the image file
// that UriSource names (System.Drawing decodes it) and throws, as WPF does, when it is missing or no image.
namespace System.Windows.Media.Imaging
{
    public sealed class BitmapImage : BitmapSource
    {
        private bool initializing;

        public Uri UriSource { get; set; }

        public void BeginInit() => initializing = true;

        public void EndInit()
        {
            if (!initializing) throw new InvalidOperationException("BeginInit must be called before EndInit.");
            initializing = false;
            if (UriSource == null) throw new InvalidOperationException("Property 'UriSource' or property 'StreamSource' must be set.");
            using (var image = System.Drawing.Image.FromFile(UriSource.IsAbsoluteUri ? UriSource.LocalPath : UriSource.OriginalString))
            {
                PixelWidth = image.Width;
                PixelHeight = image.Height;
            }
        }
    }
}
