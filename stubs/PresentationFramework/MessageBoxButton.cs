// Stand-in for WPF's System.Windows.MessageBoxButton (see PresentationFramework.csproj); values as WinForms' buttons.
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
