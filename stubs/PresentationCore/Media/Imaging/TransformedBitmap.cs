// Stand-in for WPF's System.Windows.Media.Imaging.TransformedBitmap (Mono has no PresentationCore): a source scaled by a
// ScaleTransform, drawn with System.Drawing.
using System.Drawing;
using System.Drawing.Drawing2D;

namespace System.Windows.Media.Imaging
{
    public sealed class TransformedBitmap : BitmapSource
    {
        public TransformedBitmap(BitmapSource source, Transform newTransform)
        {
            var scale = (ScaleTransform)newTransform;
            var pixels = new Bitmap((int)Math.Round(source.PixelWidth * scale.ScaleX), (int)Math.Round(source.PixelHeight * scale.ScaleY),
                System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
            using (Graphics g = Graphics.FromImage(pixels))
            {
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.DrawImage(source.Pixels, 0, 0, pixels.Width, pixels.Height);
            }
            SetPixels(pixels);
        }
    }
}
