/*
 * Makes every WPF TextBox in the application select all of its text when it gains focus, whether
 * by mouse or keyboard. Register hooks two class-level handlers. After that, the first click on an
 * unfocused box focuses it and selects everything, and any keyboard focus gain also selects
 * everything.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace BelneVel;

public static class TextBoxSelectionBehavior
{
    //  Ensure we only register global handlers once
    private static bool isRegistered;

    #region Methods - Public

    /// <summary>
    /// Class handlers from EventManager apply to all TextBox instances and cannot be unregistered,
    /// so the flag stops repeat calls from adding a second copy of each handler.
    /// </summary>
    public static void Register()
    {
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

    #endregion

    #region Methods - Private

    /// <summary>
    /// This runs on the tunnelling preview event, before the TextBox's own mouse handling, so
    /// marking it handled keeps the fresh select-all in place.
    /// </summary>
    private static void SelectAllOnFirstClick(object sender, MouseButtonEventArgs e)
    {
        if (sender is not TextBox textBox)
            return;

        //  If it already has focus, let the user place the caret normally
        if (textBox.IsKeyboardFocusWithin)
            return;

        textBox.Focus();
        textBox.SelectAll();

        //  Prevent the click from repositioning the caret
        e.Handled = true;
    }

    private static void SelectAllOnKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        if (sender is TextBox textBox)
        {
            textBox.SelectAll();
        }
    }

    #endregion
}
