// Stand-in for WPF's System.Windows.Media.SolidColorBrush (Mono has no PresentationCore): only the type, so that 006's
// settings class, which has a brush setting, loads. It paints nothing.
namespace System.Windows.Media
{
    public sealed class SolidColorBrush
    {
    }
}
