using System.Windows;
using System.Windows.Media;

namespace BelneVel.Forms
{
    /// <summary>
    /// A short message shown over the drawing, green when the step worked and red when it failed.
    /// </summary>
    public partial class WindowMessage : Window
    {
        public WindowMessage(string message, bool success)
        {
            // Also on the command line, where it stays.
            Active.Editor.WriteMessage("\n" + message);
            InitializeComponent();
            ShowText(message, success);
        }

        private void ShowText(string message, bool success)
        {
            labelMessage.Content = message;
            labelMessage.Foreground = success ? Brushes.Green : Brushes.Red;
        }

        /// <summary>
        /// Puts the window at the mouse.
        /// </summary>
        public void Move()
        {
            System.Drawing.Point p = System.Windows.Forms.Control.MousePosition;
            Left = p.X + 20;
            Top = p.Y + 50;
        }
    }
}
