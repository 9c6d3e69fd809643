// Stand-in for WPF's System.Windows.Visibility (Mono has no PresentationCore).
namespace System.Windows
{
    public enum Visibility : byte
    {
        Visible,
        Hidden,
        Collapsed
    }
}
