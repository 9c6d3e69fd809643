// Stand-in for WPF's System.Windows.MessageBoxImage (Mono has no PresentationFramework); the values are WPF's, which are
// also those of WinForms' MessageBoxIcon.
namespace System.Windows
{
    public enum MessageBoxImage
    {
        None = 0,
        Error = 16,
        Hand = 16,
        Stop = 16,
        Question = 32,
        Exclamation = 48,
        Warning = 48,
        Asterisk = 64,
        Information = 64
    }
}
