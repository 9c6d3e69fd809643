// Stand-in for WPF's System.Windows.MessageBox (Mono has no PresentationFramework): there is no screen, so the message is
// printed as "[caption] text" (as the host prints WinForms message boxes) and the box answers as its default button.
namespace System.Windows
{
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText) => Show(messageBoxText, "");

        public static MessageBoxResult Show(string messageBoxText, string caption)
        {
            Console.Out.Write("\n[" + caption + "] " + messageBoxText);
            return MessageBoxResult.OK;
        }

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            Show(messageBoxText, caption);
            return button == MessageBoxButton.YesNo || button == MessageBoxButton.YesNoCancel ? MessageBoxResult.Yes : MessageBoxResult.OK;
        }
    }
}
