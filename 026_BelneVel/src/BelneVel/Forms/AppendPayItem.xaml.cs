using System.Windows;

namespace BelneVel.Forms
{
    /// <summary>
    /// Asks for a pay item that is not in the database, to add to the post.
    /// </summary>
    public partial class AppendPayItem : Window
    {
        public AppendPayItem()
        {
            InitializeComponent();
        }

        public string PayItemName => tbName.Text.Trim();

        public string PayItemDescription => tbDescription.Text.Trim();

        private void buttonOk_Click(object sender, RoutedEventArgs e)
        {
            if (PayItemName.Length > 0) DialogResult = true;
        }
    }
}
