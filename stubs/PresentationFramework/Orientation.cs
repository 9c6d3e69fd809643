// Stand-in for WPF's System.Windows.Controls.Orientation (Mono has no PresentationFramework): the ribbon buttons' layout.
namespace System.Windows.Controls
{
    public enum Orientation
    {
        Horizontal,
        Vertical
    }
}
