using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelneVel.Forms
{
    /// <summary>
    /// Picks a pay item from the pay item database; the text box filters the list.
    /// </summary>
    public partial class PayItemDatabaseWindow : Window
    {
        public Common.PayItem SelectedPayItem2 { get; private set; }

        public PayItemDatabaseWindow(string position)
        {
            InitializeComponent();
            Title = Title + " - " + position;
            FillList();
        }

        private void FillList()
        {
            string filter = tbFilter.Text.Trim().ToLower();
            lbPayItems.Items.Clear();
            foreach (Common.PayItem payItem in PayItemDBUtility.pid.MasterListOfCategories.SelectMany(c => c.PayItems))
            {
                string display = payItem.attributes.Id + " - " + payItem.attributes.Description;
                if (filter.Length == 0 || display.ToLower().Contains(filter))
                    lbPayItems.Items.Add(new ListBoxItem { Content = display, Tag = payItem });
            }
        }

        private void tbFilter_TextChanged(object sender, TextChangedEventArgs e) => FillList();

        private void buttonOk_Click(object sender, RoutedEventArgs e)
        {
            if (lbPayItems.SelectedItem is ListBoxItem item)
            {
                SelectedPayItem2 = (Common.PayItem)item.Tag;
                DialogResult = true;
            }
        }
    }
}
