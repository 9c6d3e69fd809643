// Stand-in for WPF's System.Windows.Interop.Imaging (Mono has no PresentationCore): a bitmap source read from a GDI bitmap
// handle with System.Drawing.
using System.Windows.Media.Imaging;

namespace System.Windows.Interop
{
    public static class Imaging
    {
        public static BitmapSource CreateBitmapSourceFromHBitmap(IntPtr bitmap, IntPtr palette, Int32Rect sourceRect, BitmapSizeOptions sizeOptions)
        {
            using (System.Drawing.Bitmap whole = System.Drawing.Image.FromHbitmap(bitmap))
                return new InteropBitmap(sourceRect.IsEmpty ? new System.Drawing.Bitmap(whole)
                    : whole.Clone(new System.Drawing.Rectangle(sourceRect.X, sourceRect.Y, sourceRect.Width, sourceRect.Height), whole.PixelFormat));
        }
    }
}
