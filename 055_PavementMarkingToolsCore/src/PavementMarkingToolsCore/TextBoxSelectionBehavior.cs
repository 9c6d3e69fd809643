/*
 * Makes every WPF TextBox select its whole text when it gains focus, by registering two
 * class-level handlers once for the application.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PavementMarkingToolsCore
{
    public static class TextBoxSelectionBehavior
    {
        private static bool isRegistered;

        public static void Register()
        {
            // The guard keeps repeated calls from adding the class handlers a second time, which
            // would make each handler run twice.
            if (isRegistered)
                return;

            EventManager.RegisterClassHandler(
                typeof(TextBox),
                UIElement.PreviewMouseLeftButtonDownEvent,
                new MouseButtonEventHandler(SelectAllOnFirstClick));

            EventManager.RegisterClassHandler(
                typeof(TextBox),
                UIElement.GotKeyboardFocusEvent,
                new KeyboardFocusChangedEventHandler(SelectAllOnKeyboardFocus));

            isRegistered = true;
        }

        private static void SelectAllOnFirstClick(object sender, MouseButtonEventArgs e)
        {
            // Only a click on a box without focus is taken over. Marking it handled stops the
            // click from placing the caret and undoing the selection, while later clicks behave
            // normally.
            if (sender is not TextBox textBox || textBox.IsKeyboardFocusWithin)
                return;

            textBox.Focus();
            textBox.SelectAll();
            e.Handled = true;
        }

        private static void SelectAllOnKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (sender is TextBox textBox)
            {
                textBox.SelectAll();
            }
        }
    }
}
