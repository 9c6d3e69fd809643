// Stand-in for WPF's System.Windows.Media.PixelFormat (Mono has no PresentationCore): a pixel layout's bits a pixel.
namespace System.Windows.Media
{
    public struct PixelFormat
    {
        internal PixelFormat(int bitsPerPixel) => BitsPerPixel = bitsPerPixel;

        public int BitsPerPixel { get; }
    }
}
