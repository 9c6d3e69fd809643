// Stand-in for WPF's System.Windows.MessageBox (see PresentationFramework.csproj): Mono has no WPF, so the message shows
// in a WinForms message box with the same buttons and answer.
namespace System.Windows
{
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText) =>
            Show(messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.None);

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon) =>
            (MessageBoxResult)(int)Forms.MessageBox.Show(messageBoxText, caption, (Forms.MessageBoxButtons)(int)button, (Forms.MessageBoxIcon)(int)icon);
    }
}
