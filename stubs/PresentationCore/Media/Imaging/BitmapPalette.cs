// Stand-in for WPF's System.Windows.Media.Imaging.BitmapPalette (Mono has no PresentationCore): type only, for the
// palette argument that 006's icon conversion passes as null.
namespace System.Windows.Media.Imaging
{
    public sealed class BitmapPalette
    {
    }
}
