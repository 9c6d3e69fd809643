// Stand-in for WPF's System.Windows.Media.Imaging.BitmapSizeOptions (Mono has no PresentationCore): the sizes asked of
// a bitmap made from a handle; only the empty options (the bitmap's own size) are asked for.
namespace System.Windows.Media.Imaging
{
    public class BitmapSizeOptions
    {
        private BitmapSizeOptions()
        {
        }

        public static BitmapSizeOptions FromEmptyOptions() => new BitmapSizeOptions();
    }
}
