// Stand-in for WPF's System.Windows.Controls.Image (Mono has no PresentationFramework): only the type, so that
// signatures naming it resolve at run time. It draws nothing.
namespace System.Windows.Controls
{
    public class Image
    {
    }
}
