// Stand-in for WPF's System.Windows.MessageBoxButton (Mono has no PresentationFramework); the values are WPF's, which are
// also those of WinForms' MessageBoxButtons.
namespace System.Windows
{
    public enum MessageBoxButton
    {
        OK = 0,
        OKCancel = 1,
        YesNoCancel = 3,
        YesNo = 4
    }
}
