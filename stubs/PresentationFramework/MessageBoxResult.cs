// Stand-in for WPF's System.Windows.MessageBoxResult (see PresentationFramework.csproj); values as WinForms' results.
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
