// Stand-in for WPF's System.Windows.FrameworkElement (Mono has no PresentationFramework): only the type, so that
// signatures naming it load (006's invoked-subassembly graphics). It shows nothing.
namespace System.Windows
{
    public class FrameworkElement : UIElement
    {
    }
}
