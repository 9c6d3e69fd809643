// Stand-in for WPF's System.Windows.Interop.InteropBitmap (Mono has no PresentationCore): the bitmap source that
// Imaging makes from a GDI bitmap.
using System.Windows.Media.Imaging;

namespace System.Windows.Interop
{
    public sealed class InteropBitmap : BitmapSource
    {
        internal InteropBitmap(System.Drawing.Bitmap pixels) => SetPixels(pixels);
    }
}
