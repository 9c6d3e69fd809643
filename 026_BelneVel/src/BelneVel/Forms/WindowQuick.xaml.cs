using System.Windows;

namespace BelneVel.Forms
{
    /// <summary>
    /// The quick bar shown in place of the palette: the label commands and the way back.
    /// </summary>
    public partial class WindowQuick : Window
    {
        public WindowQuick()
        {
            InitializeComponent();
        }

        private void buttonPanelLabel_Click(object sender, RoutedEventArgs e) => Active.ExecCommand("FDOTPANELLABEL");

        private void buttonPostLabel_Click(object sender, RoutedEventArgs e) => Active.ExecCommand("FDOTPOSTLABEL");

        private void buttonPostCount_Click(object sender, RoutedEventArgs e) => Active.ExecCommand("FDOTPOSTLABELCOUNT");

        private void buttonPalette_Click(object sender, RoutedEventArgs e)
        {
            Hide();
            Active.ExecCommand("PeltelinSigns");
        }
    }
}
