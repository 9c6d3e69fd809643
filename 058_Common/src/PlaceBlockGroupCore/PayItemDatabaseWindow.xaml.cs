/*
 * Shows a modal tree of the pay item database in PayItemDBUtility.pid so the user can pick a pay
 * item that has a block. It then builds that Block, plus the Blocks of the pay items beside it,
 * for the caller. TryGetPIDBWindow is the entry point: it stores the position in a static field,
 * creates and shows the window, and hands back the window only when the dialog ends with a true
 * result. LoadTreeView rebuilds the tree from the database each time the search filter changes,
 * keeping only matching pay items and the nested categories that still contain something. Both OK
 * and double-click go through SelectPayItem, which fills SelectedBlock and BlockCollection and
 * closes the dialog.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.ComponentModel;
using Common;
using System.Linq;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// Interaction logic for PayItemDatabaseWindow.xaml
    /// </summary>
    public partial class PayItemDatabaseWindow : Window
    {
        /// <summary>
        /// SelectPayItem fills this with a Block for every pay item node under the selected node's
        /// parent category, including nested sub-categories. Callers read it once the dialog
        /// returns.
        /// </summary>
        public Blocks BlockCollection { get; } = new Blocks();
        /// <summary>
        /// Holds the trimmed search text. Empty or whitespace means no filtering.
        /// </summary>
        private string FilterString = String.Empty;

        /// <summary>
        /// Static and set by TryGetPIDBWindow before the window is built. Every BuildPIBlock call
        /// in this class receives it.
        /// </summary>
        private static string Position { get; set; }
        public Block SelectedBlock { get; set; }

        public PayItemDatabaseWindow(string position)
        {
            // Without a loaded database the constructor returns before InitializeComponent.
            // TryGetPIDBWindow checks the same condition and discards the instance.
            if (PayItemDBUtility.pid == null)
            {
                return;
            }

            InitializeComponent();

            // Restores the size and position that PIDWindow_Closing stored in the settings.
            Width = Properties.Settings.Default.piddialogwidth;
            Height = Properties.Settings.Default.piddialogheight;
            Top = Properties.Settings.Default.piddialogtop;
            Left = Properties.Settings.Default.piddialogleft;

            LoadTreeView();
        }

        public static void TryGetPIDBWindow(out PayItemDatabaseWindow dbw, string position)
        {
            Position = position;
            dbw = new PayItemDatabaseWindow(position);
            // The constructor always yields an instance, so a missing database is detected here,
            // shown to the user and logged, and dbw comes back null.
            if (PayItemDBUtility.pid == null)
            {
                dbw = null;
                string message = "Unable to open Pay item database window. Contact support.";
                System.Windows.Forms.MessageBox.Show(message, "Error Opening PID",
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                LoggerUtility.Log(message);
                return;
            }

            // ShowDialog blocks until the window closes. Only a true DialogResult, set by
            // SelectPayItem, keeps dbw for the caller; any other outcome, such as Cancel, returns
            // null.
            dbw.ShowDialog();
            if (dbw.DialogResult == true)
            {
                return;
            }

            dbw = null;
        }

        #region EventHandlers

        private void PIDWindow_Loaded(object sender, RoutedEventArgs e)
        {
            Activate();
        }

        private void PIDWindow_Closing(object sender, CancelEventArgs e)
        {
            // save the relevant properties for the next time the window is opened
            Properties.Settings.Default.piddialogheight = Height;
            Properties.Settings.Default.piddialogwidth = Width;
            Properties.Settings.Default.piddialogtop = Top;
            Properties.Settings.Default.piddialogleft = Left;
        }

        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            SelectPayItem();
        }

        /// <summary>
        /// Shares the OK path. Double-clicking a category node ends in the nothing-selected
        /// warning, because category nodes have no Tag.
        /// </summary>
        private void TreeViewPayItem_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            SelectPayItem();
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        private void ButtonCollapse_Click(object sender, RoutedEventArgs e)
        {
            NodeCollapsor();
        }

        private void ButtonExpand_Click(object sender, RoutedEventArgs e)
        {
            InitializeExpander();
        }

        private void ButtonSearch_Click(object sender, RoutedEventArgs e)
        {
            // Search runs from this button or from Return in the text box. Both trim the text and
            // fully rebuild the tree.
            FilterString = TextBoxSearch.Text.Trim();
            LoadTreeView();
        }

        private void TextBoxSearch_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                FilterString = TextBoxSearch.Text.Trim();
                LoadTreeView();
            }
        }

        #endregion

        /// <summary>
        /// Expands exactly those category nodes that lead to a pay item node, and returns whether
        /// the subtree holds one; a non-null Tag marks a pay item node. Every child is visited even
        /// after a match, so all matching branches open and categories without matches are
        /// collapsed.
        /// </summary>
        private bool ExpandParentsOfMatches(TreeViewItem node)
        {
            if (node == null) return false;

            // Pay item nodes are only present when they match the filter
            if (node.Tag != null)
                return true;

            // For category nodes, recursively check children
            bool anyChildMatch = false;
            foreach (var child in node.Items.OfType<TreeViewItem>())
            {
                if (ExpandParentsOfMatches(child))
                    anyChildMatch = true;
            }

            node.IsExpanded = anyChildMatch;
            return anyChildMatch;
        }

        private void LoadTreeView(bool IsCollapsed = false)
        {
            // Rebuilding from scratch discards any earlier expansion and selection.
            TreeViewPayItem.Items.Clear();

            // Root categories are always added, even when nothing under them matches. Nested
            // categories, by contrast, are dropped by getCategories when they end up empty.
            foreach (Category rootCategory in PayItemDBUtility.pid.Categories)
            {
                var categoryNode = new TreeViewItem
                {
                    Header = rootCategory.Title
                };

                TreeViewPayItem.Items.Add(categoryNode);

                getCategories(categoryNode, rootCategory.Categories);
                getPayItems(categoryNode, rootCategory);
            }

            // With no filter every root is closed, and the freshly created nested nodes start
            // collapsed as well.
            if (string.IsNullOrWhiteSpace(FilterString))
            {
                // If no filter, default-collapse all root categories.
                foreach (var obj in TreeViewPayItem.Items)
                {
                    if (obj is TreeViewItem tvi)
                        tvi.IsExpanded = false;
                }
            }
            else
            {
                // With an active filter, expand parents that lead to matches
                foreach (var obj in TreeViewPayItem.Items)
                {
                    if (obj is TreeViewItem tvi)
                        ExpandParentsOfMatches(tvi);
                }
            }
        }

        /// <summary>
        /// Children are built before a node is attached, so its child count decides whether to keep
        /// it. A category is pruned when neither its sub-categories nor its pay items survive the
        /// filter.
        /// </summary>
        private void getCategories(TreeViewItem parentNode, List<Category> categories)
        {
            foreach (Category category in categories)
            {
                var categoryNode = new TreeViewItem
                {
                    Header = category.Title
                };

                getCategories(categoryNode, category.Categories);
                getPayItems(categoryNode, category);

                // Only add this category if it ends up having children
                if (categoryNode.Items.Count > 0)
                    parentNode.Items.Add(categoryNode);
            }
        }

        private void getPayItems(TreeViewItem parentNode, Category category)
        {
            if (category.PayItems == null)
                return;

            foreach (PayItem payItem in category.PayItems)
            {
                // Pay items without a block name are never shown, so every visible leaf is a block
                // candidate.
                if (string.IsNullOrWhiteSpace(payItem.attributes.Block))
                    continue;

                // Build display string
                string display = "BLOCK - " + payItem.attributes.Id + " - " + payItem.attributes.Description;

                bool matches = string.IsNullOrWhiteSpace(FilterString) ||
                               display.ToLower().Contains(FilterString.ToLower());

                if (!matches)
                    continue;

                // Elsewhere in this class, a PayItem in Tag is what marks a node as a pay item and
                // not a category.
                var payNode = new TreeViewItem
                {
                    Header = display,
                    Tag = payItem
                };

                parentNode.Items.Add(payNode);
            }
        }

        /// <summary>
        /// Walks the subtree depth-first, building a Block for each pay item node and descending
        /// into category nodes that have children. Null results are skipped, and Blocks are
        /// appended without clearing the collection first.
        /// </summary>
        private void BuildBlockCollection(TreeViewItem nodeParent)
        {
            foreach (TreeViewItem obj in nodeParent.Items)
            {
                if (obj.Tag == null)
                {
                    // Category node: drill in if it has children
                    if (obj.Items.Count > 0)
                        BuildBlockCollection(obj);

                    continue;
                }

                // PayItem node: build block and add if not null
                Block payItemBlock = BlockUtility.BuildPIBlock((PayItem)obj.Tag, Position);

                if (payItemBlock != null)
                    BlockCollection.Add(payItemBlock);
            }
        }

        private void SelectPayItem()
        {
            try
            {
                // Both outputs are reset first, so a failed attempt does not keep results from an
                // earlier one.
                SelectedBlock = null;
                BlockCollection.Clear();

                TreeViewItem selectedNode = TreeViewPayItem.SelectedItem as TreeViewItem;
                // A missing selection and a category node (no Tag) both count as nothing selected.
                if (selectedNode?.Tag == null)
                {
                    System.Windows.Forms.MessageBox.Show("Nothing selected. Please select a payitem with a valid block.",
                        "No Block Selected", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    return;
                }

                SelectedBlock = BlockUtility.BuildPIBlock((PayItem)selectedNode.Tag, Position);
                if (SelectedBlock == null)
                {
                    System.Windows.Forms.MessageBox.Show("The block for the selected payitem could not be built. Please select a payitem with a valid block.",
                        "No Block Selected", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                    return;
                }

                // The owning ItemsControl of a pay item container is its category node, because
                // pay items are only ever added under category nodes. BlockCollection therefore
                // also contains the selected item, built a second time.
                TreeViewItem parentNode = (TreeViewItem)ItemsControl.ItemsControlFromItemContainer(selectedNode);
                BuildBlockCollection(parentNode);

                DialogResult = true;
                Close();
            }
            catch (Exception ex)
            {
                string errorMessage = "Error occured selecting the block.";
                System.Windows.Forms.MessageBox.Show(errorMessage, "PayitemDb Window Error",
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                LoggerUtility.Log($"Exception - SelectPayItem; {errorMessage}: {ex.Message}");
                LoggerUtility.LogEx(ex);
            }
        }

        /// <summary>
        /// Collapses every descendant depth-first, but leaves rootitem itself to the caller, as
        /// NodeCollapsor does.
        /// </summary>
        private void CollapseAllNodes(TreeViewItem rootitem)
        {
            foreach (TreeViewItem node in rootitem.Items)
            {
                if (node == null)
                    continue;

                CollapseAllNodes(node);
                node.IsExpanded = false;
            }
        }

        private void ExpandAllNodes(TreeViewItem rootitem)
        {
            foreach (TreeViewItem node in rootitem.Items)
            {
                if (node == null)
                    continue;

                ExpandAllNodes(node);
                node.IsExpanded = true;
            }
        }

        /// <summary>
        /// Collapses the whole subtree below each root and then the root itself. InitializeExpander
        /// mirrors this to open the full tree.
        /// </summary>
        private void NodeCollapsor()
        {
            foreach (TreeViewItem node in TreeViewPayItem.Items)
            {
                if (node == null)
                    continue;

                CollapseAllNodes(node);
                node.IsExpanded = false;
            }
        }

        private void InitializeExpander()
        {
            foreach (TreeViewItem node in TreeViewPayItem.Items)
            {
                if (node == null)
                    continue;

                ExpandAllNodes(node);
                node.IsExpanded = true;
            }
        }
    }
}
