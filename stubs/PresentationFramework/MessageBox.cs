// Stand-in for WPF's System.Windows.MessageBox (Mono has no PresentationFramework): handed on to the WinForms message box,
// which opens under Xvfb (the host prints and closes it), its answer given back as WPF's.
namespace System.Windows
{
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText) => Show(messageBoxText, "", MessageBoxButton.OK, MessageBoxImage.None);

        public static MessageBoxResult Show(string messageBoxText, string caption) => Show(messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.None);

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button) =>
            Show(messageBoxText, caption, button, MessageBoxImage.None);

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon) =>
            (MessageBoxResult)(int)Forms.MessageBox.Show(messageBoxText, caption, (Forms.MessageBoxButtons)(int)button, (Forms.MessageBoxIcon)(int)icon);
    }
}
