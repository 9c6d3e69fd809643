// Stand-in for WPF's System.Windows.Media.PixelFormats (Mono has no PresentationCore): the pixel layouts 006's icon
// conversion names.
namespace System.Windows.Media
{
    public static class PixelFormats
    {
        /// <summary>32 bits a pixel, premultiplied BGRA: the layout every stand-in bitmap source holds.</summary>
        public static PixelFormat Pbgra32 => new PixelFormat(32);
    }
}
