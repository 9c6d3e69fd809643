// Stand-in for WPF's System.Windows.Controls.TreeView (Mono has no PresentationFramework): only the type, so that classes whose
// fields name it load (058's windows, now that Window is here for 026's). It shows nothing.
namespace System.Windows.Controls
{
    public class TreeView : Control
    {
    }
}
