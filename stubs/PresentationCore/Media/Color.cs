// Stand-in for WPF's System.Windows.Media.Color (Mono has no PresentationCore): only the type, so that fields naming it
// load (006's label properties). It holds no colour.
namespace System.Windows.Media
{
    public struct Color
    {
    }
}
