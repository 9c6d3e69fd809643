// Stand-in for WPF's System.Windows.Media.Imaging.BitmapSource (Mono has no PresentationCore): its size and, where the
// source was read, its pixels (32 bits, premultiplied BGRA) held in a System.Drawing bitmap.
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace System.Windows.Media.Imaging
{
    public abstract class BitmapSource : ImageSource
    {
        internal Bitmap Pixels { get; private set; }
        public int PixelWidth { get; protected set; }
        public int PixelHeight { get; protected set; }
        public virtual PixelFormat Format => new PixelFormat(32);

        internal void SetPixels(Bitmap pixels)
        {
            Pixels = pixels;
            PixelWidth = pixels.Width;
            PixelHeight = pixels.Height;
        }

        /// <summary>Copies the rows into pixels (a byte array), each stride bytes on from offset.</summary>
        public virtual void CopyPixels(Array pixels, int stride, int offset)
        {
            BitmapData data = Pixels.LockBits(new Rectangle(0, 0, PixelWidth, PixelHeight), ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
            try
            {
                var row = new byte[PixelWidth * 4];
                for (int y = 0; y < PixelHeight; y++)
                {
                    Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length);
                    Buffer.BlockCopy(row, 0, pixels, offset + y * stride, row.Length);
                }
            }
            finally
            {
                Pixels.UnlockBits(data);
            }
        }
    }
}
