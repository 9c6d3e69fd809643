using System.Windows;

namespace BelneVel.Forms
{
    /// <summary>
    /// Removes labels and connectors whose panel or post is gone.
    /// </summary>
    public partial class WindowCleanUp : Window
    {
        public WindowCleanUp()
        {
            InitializeComponent();
        }

        private void buttonLabels_Click(object sender, RoutedEventArgs e) => RefreshEvent.CleanLabels();

        private void buttonConnectors_Click(object sender, RoutedEventArgs e) => RefreshEvent.CleanConnectors();

        private void buttonClose_Click(object sender, RoutedEventArgs e) => Hide();
    }
}
