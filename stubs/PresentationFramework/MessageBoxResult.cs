// Stand-in for WPF's System.Windows.MessageBoxResult (Mono has no PresentationFramework); the values are WPF's, which are
// also those of WinForms' DialogResult.
namespace System.Windows
{
    public enum MessageBoxResult
    {
        None = 0,
        OK = 1,
        Cancel = 2,
        Yes = 6,
        No = 7
    }
}
