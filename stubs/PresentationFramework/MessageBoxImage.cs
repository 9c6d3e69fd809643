// Stand-in for WPF's System.Windows.MessageBoxImage (Mono has no PresentationFramework).
namespace System.Windows
{
    public enum MessageBoxImage
    {
        None = 0, Error = 16, Question = 32, Warning = 48, Information = 64
    }
}
