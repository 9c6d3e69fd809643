/*
 * Shows a modal dialog for picking a pay item from the database in PayItemDBUtility.pid, listing
 * only top-level categories whose title contains "Pavement Markings". LoadTreeView rebuilds the
 * tree from scratch each time: getCategories recurses through subcategories and getPayItems adds
 * leaf nodes that hold their PayItem in Tag, keeping only those that pass FilterString. The Search
 * button or Enter sets FilterString and rebuilds, after which ExpandParentsOfMatches opens only
 * the branches that lead to leaves. Choosing a leaf with OK or a double-click stores the selection
 * and closes with DialogResult true, and TryGetPIDBWindow hands the window back only in that case.
 */
using Common;
using Renvoto.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PavementMarkingToolsCore
{
    /// <summary>
    /// Interaction logic for PayItemDatabaseWindow.xaml
    /// </summary>
    public partial class PayItemDatabaseWindow : Window
    {
        /// <summary>
        /// Search text shared by the rebuild methods; empty or whitespace means no filtering, and
        /// the handlers trim it before storing.
        /// </summary>
        string FilterString = string.Empty;
        private bool DontShow { get; }


        /// <summary>
        /// Header text of the chosen leaf in the form "Id - Description - Layer"; set only in
        /// SelectPayItem.
        /// </summary>
        public string SelectedPayItem { get; set; }
        /// <summary>
        /// The PayItem object taken from the chosen leaf's Tag, set together with SelectedPayItem.
        /// </summary>
        public PayItem SelectedPayItem2 { get; set; }

        public PayItemDatabaseWindow()
        {
            // When the database is not loaded, the constructor returns before InitializeComponent,
            // so no XAML content or tree is built.
            if (PayItemDBUtility.pid == null)
            {
                return;
            }

            InitializeComponent();
            LoadTreeView();
        }

        /// <summary>
        /// On return, dbw is the closed window when the user confirmed a pay item, so the caller
        /// can read SelectedPayItem2; it is null when the database is missing (after a warning box
        /// and a log entry) or when the dialog was cancelled or closed.
        /// </summary>
        public static void TryGetPIDBWindow(out PayItemDatabaseWindow dbw)
        {
            dbw = new();

            if (PayItemDBUtility.pid == null)
            {
                dbw = null;
                string msg = "Unable to open Pay item database window. Contact support.";
                System.Windows.Forms.MessageBox.Show(msg, "Error Opening PID", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                LoggerUtility.Log(msg);
                return;
            }

            // ShowDialog blocks until the window closes, so DialogResult below is already final.
            dbw.ShowDialog();

            if (dbw.DialogResult == true)
            {
                //We dont need to do anything here, the dialog will be processed back in the caller
            }
            else
            {
                dbw = null;
            }
        }


        void PIDWindow_Loaded(object sender, RoutedEventArgs e)
        {
            Activate();
        }

        private void PIDWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            try
            {
                // Errors while saving the size are only logged, so they never stop the window from
                // closing.
                Program.settings.PayItemDialogWidth = Width;
                Program.settings.PayItemDialogHeight = Height;
                Program.settings.SaveSettings();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        void LoadTreeView()
        {
            // Clearing first keeps repeated searches from stacking duplicate nodes.
            TreeViewPayItem.Items.Clear();
            if (PayItemDBUtility.pid == null) return;

            foreach (Category category in PayItemDBUtility.pid.Categories)
            {
                // The title match is case-sensitive, and a matching top-level category is added
                // even when the filter leaves it empty, unlike subcategories.
                if (category.Title.Contains("Pavement Markings"))
                {
                    var n = new TreeViewItem();
                    n.Header = category.Title;
                    TreeViewPayItem.Items.Add(n);
                    getCategories(n, category.Categories);
                    getPayItems(n, category);
                }
            }

            // With no filter every top-level node is collapsed; with a filter only the paths to
            // matching leaves are opened.
            if (string.IsNullOrWhiteSpace(FilterString))
            {
                foreach (var o in TreeViewPayItem.Items)
                {
                    if (o is TreeViewItem i) i.IsExpanded = false;
                }
            }
            else
            {
                foreach (var o in TreeViewPayItem.Items)
                {
                    if (o is TreeViewItem i) ExpandParentsOfMatches(i);
                }
            }
        }

        /// <summary>
        /// returns true if any children of the node contains values matching the filter
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        bool ExpandParentsOfMatches(TreeViewItem node)
        {
            if (node == null) return false;
            // A non-null Tag marks a pay item leaf, and getPayItems adds only leaves that pass the
            // filter, so reaching one counts as a match.
            if (node.Tag != null) return true;

            bool Result = false;

            // Every child is visited without stopping early, so all matching branches expand.
            // Example: top > sub > leaf returns true at the leaf, then sub and top are both
            // expanded; a category without leaves is collapsed.
            foreach (var o in node.Items)
            {
                if (o is TreeViewItem i)
                {
                    if (ExpandParentsOfMatches(i)) Result = true;
                }
            }

            node.IsExpanded = Result;

            return Result;
        }

        void getCategories(TreeViewItem n, List<Category> cats)
        {
            foreach (var subc in cats)
            {
                var subn = new TreeViewItem();
                subn.Header = subc.Title;
                getCategories(subn, subc.Categories);
                getPayItems(subn, subc);
                // A subcategory is kept only if it ends up with children, so branches without
                // matches are pruned bottom-up; a subcategory whose single item fails the filter
                // and that has no subcategories is dropped.
                if (subn.Items.Count > 0) n.Items.Add(subn);
            }
        }

        void getPayItems(TreeViewItem n, Category cat)
        {
            if (cat.PayItems == null) return;

            foreach (var pi in cat.PayItems)
            {
                // The filter is tested against this whole header, so a match can come from the Id,
                // the Description or the Layer.
                string s = pi.attributes.Id + " - " + pi.attributes.Description + " - " + pi.attributes.Layer;
                bool ok = true;

                if (!string.IsNullOrWhiteSpace(FilterString))
                {
                    // Both sides are lowercased, which makes this a case-insensitive substring
                    // test.
                    if (!s.ToLower().Contains(FilterString.ToLower())) ok = false;
                }

                if (ok)
                {
                    var subn = new TreeViewItem();
                    subn.Header = s;
                    subn.Tag = pi;
                    n.Items.Add(subn);
                }
            }
        }

        private void ButtonSearch_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                FilterString = TextBoxSearch.Text.Trim();
                LoadTreeView();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        void SelectPayItem()
        {
            try
            {
                TreeViewItem Item = new();
                Item = (TreeViewItem)TreeViewPayItem.SelectedItem;

                // Category nodes have no Tag, so selecting one is refused with a warning just like
                // selecting nothing.
                if (Item == null || Item.Tag == null)
                {
                    System.Windows.Forms.MessageBox.Show("Nothing selected. Please select a payitem with a valid block.", "No Block Selected", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    return;
                }

                SelectedPayItem = Item.Header.ToString();
                SelectedPayItem2 = (PayItem)Item.Tag;

                DialogResult = true;
                Close();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            SelectPayItem();

        }

        /// <summary>
        /// Depth-first: children are expanded before the node itself.
        /// </summary>
        void ExpandAllNodes(TreeViewItem rootitem)
        {
            foreach (var a in rootitem.Items.Cast<TreeViewItem>())
            {
                if (a == null) continue;
                ExpandAllNodes(a);
                a.IsExpanded = true;
            }
        }

        void CollapseAllNodes(TreeViewItem rootitem)
        {
            foreach (var a in rootitem.Items.Cast<TreeViewItem>())
            {
                if (a == null) continue;
                CollapseAllNodes(a);
                a.IsExpanded = false;
            }
        }
        /// <summary>
        /// Opens every node in the tree, top-level ones included; used by the Expand button.
        /// </summary>
        void InitializeExpander()
        {
            foreach (var a in TreeViewPayItem.Items.Cast<TreeViewItem>())
            {
                if (a == null) continue;
                ExpandAllNodes(a);
                a.IsExpanded = true;
            }
        }

        private void ButtonExpand_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                InitializeExpander();
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }


        private void ButtonCollapse_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                foreach (var a in TreeViewPayItem.Items.Cast<TreeViewItem>())
                {
                    if (a == null) continue;
                    CollapseAllNodes(a);
                    a.IsExpanded = false;
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
        }

        private void TreeViewPayItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            SelectPayItem();
        }

        /// <summary>
        /// Enter repeats the Search button's steps, but without its try/catch.
        /// </summary>
        private void TextBoxSearch_KeyDown(object sender, KeyEventArgs e)
        {

            if (e.Key == Key.Enter)
            {
                FilterString = TextBoxSearch.Text.Trim();
                LoadTreeView();
            }
        }
    }
}
