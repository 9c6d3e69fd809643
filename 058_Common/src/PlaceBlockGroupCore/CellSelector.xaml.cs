using System.Windows;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// Picks a custom block: a library drawing, then one of its named blocks.
    /// </summary>
    public partial class CellSelector : Window
    {
        public string CustomLibrary { get; private set; } = Properties.Settings.Default.userCustomLibrary;
        public string CustomCellName { get; private set; }

        public CellSelector()
        {
            InitializeComponent();
            ShowLibrary(CustomLibrary);
        }

        private void ShowLibrary(string library)
        {
            TextBoxLibrary.Text = library;
            ListBoxBlocks.ItemsSource = System.IO.File.Exists(library) ? Common.BlockUtility.GetBlocksCollectionFromLibrary(library) : null;
        }

        private void ButtonBrowse_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new System.Windows.Forms.OpenFileDialog { Filter = "Drawing (*.dwg)|*.dwg", Title = "Block Library" };
            if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
            CustomLibrary = dialog.FileName;
            Properties.Settings.Default.userCustomLibrary = CustomLibrary;
            ShowLibrary(CustomLibrary);
        }

        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            if (ListBoxBlocks.SelectedItem is not string name) return;
            CustomCellName = name;
            DialogResult = true;
        }
    }
}
