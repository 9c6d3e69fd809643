using System.Windows;

namespace BelneVel.Forms
{
    /// <summary>
    /// Asks for an assembly XML file and whether its settings come with it.
    /// </summary>
    public partial class OpenAssembly : Window
    {
        public string path = string.Empty;

        public OpenAssembly()
        {
            InitializeComponent();
        }

        private void buttonBrowse_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new Microsoft.Win32.OpenFileDialog { Filter = "Assembly (*.xml)|*.xml" };
            if (dialog.ShowDialog() == true) tbPath.Text = dialog.FileName;
        }

        private void buttonOk_Click(object sender, RoutedEventArgs e)
        {
            path = tbPath.Text;
            DialogResult = true;
        }
    }
}
