// Stand-in for WPF's System.Windows.Media.Imaging.FormatConvertedBitmap (Mono has no PresentationCore): a source's
// pixels in 32-bit premultiplied BGRA, the one layout the stand-in bitmap sources hold, drawn with System.Drawing.
using System.Drawing;

namespace System.Windows.Media.Imaging
{
    public sealed class FormatConvertedBitmap : BitmapSource
    {
        public FormatConvertedBitmap(BitmapSource source, PixelFormat destinationFormat, BitmapPalette destinationPalette, double alphaThreshold)
        {
            SetPixels(source.Pixels.Clone(new Rectangle(0, 0, source.PixelWidth, source.PixelHeight), System.Drawing.Imaging.PixelFormat.Format32bppPArgb));
        }
    }
}
