/*
 * Loads the item database XML when the form opens, builds the category tree from nested
 * categories, and flattens that tree into the lower pay-items grid, with a bold header row for
 * each category followed by its items. Each tree node's Tag holds its category's item list, which
 * later steps cast back to List<ItemXmlData>. Selecting a node shows its items in the upper grid
 * and scrolls the lower grid to that category's header row. Selecting an item in the upper grid
 * shows its adhocs in the side grid.
 */
using PELTELIN.CADD.Common;
using PELTELIN.CADD.Common.Xml.Data;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace EntityManager20
{
    public partial class EntityManagerDatabaseViewerForm : Form
    {
        readonly string EntityManagerItemDatabaseFilePath = Path.Combine(PELTELIN2027C3DEnvironment.ProjectsDirectoryReg, "EntityManagerItemDatabase.xml");

        public EntityManagerDatabaseViewerForm()
        {
            InitializeComponent();
        }

        private void EntityManagerPayitemDatabaseForm_Load(object sender, EventArgs e)
        {
            EntityManagerItemXmlData entityManagerXmlData = EntityManagerItemXmlData.DeserializeEntityManagerItemXmlData(EntityManagerItemDatabaseFilePath);
            LoadTreeViewCategories(entityManagerXmlData);
            LoadDataGridViewItems();
            // Must run after LoadDataGridViewItems, because it reads the Placeable cell of the
            // rows that step binds.
            FormatDataGridViewItemsCategoryRows();
        }

        private void LoadTreeViewCategories(EntityManagerItemXmlData entityManagerXmlData)
        {
            foreach (CategoryXmlData category in entityManagerXmlData.Categories)
            {
                TreeNode parentNode = new TreeNode();
                parentNode.Text = category.Category;
                // The Tag is cast back to List<ItemXmlData> by LoadDataGridViewItems,
                // RecurseSubNodes and treeViewCategories_AfterSelect.
                parentNode.Tag = category.Items;

                RecurseSubCategories(category, parentNode);

                treeViewCategories.Nodes.Add(parentNode);
            }
        }

        private static void RecurseSubCategories(CategoryXmlData categoryXmlData, TreeNode treeNode)
        {
            foreach( CategoryXmlData subCategory in categoryXmlData.SubCategories)
            {
                TreeNode subNode = new TreeNode();
                subNode.Text = subCategory.Category;
                subNode.Tag = subCategory.Items;
                if(subCategory.SubCategories.Count > 0)
                {
                    RecurseSubCategories(subCategory, subNode);
                }
                treeNode.Nodes.Add(subNode);
            }
        }

        private void LoadDataGridViewItems()
        {
            List<ItemXmlData> itemsList = new List<ItemXmlData>();
            foreach (TreeNode node in treeViewCategories.Nodes)
            {
                // Descendants are emitted before this node's own header. For root Roads with child
                // Drainage, the rows come out as the DRAINAGE header, Drainage's items, the ROADS
                // header, then Roads' items.
                RecurseSubNodes(node, itemsList);

                ItemXmlData category = new ItemXmlData();
                category.ItemName = node.Text.ToUpper();
                // The upper-cased FullPath in ItemDescription is what AfterSelect matches to find
                // this header row. With the default backslash separator, Drainage under Roads
                // gives ROADS\DRAINAGE.
                category.ItemDescription = node.FullPath.ToUpper();
                // Placeable false marks a header row, which FormatDataGridViewItemsCategoryRows
                // later bolds.
                category.Placeable = false;
                category.TreeViewFullPath = node.FullPath;
                itemsList.Add(category);
                
                foreach ( ItemXmlData item in (List<ItemXmlData>)node.Tag )
                {
                    ItemXmlData i = new ItemXmlData();
                    i = item;
                    i.TreeViewFullPath = node.FullPath;
                    i.Placeable = true;
                    itemsList.Add(i);
                }
            }

            dataGridViewPayItems.DataSource = itemsList;
        }

        private static void RecurseSubNodes(TreeNode treeNode, List<ItemXmlData> itemsList)
        {
            foreach( TreeNode node in treeNode.Nodes )
            {
                // Recursing before adding this node's header keeps the same children-first order
                // as LoadDataGridViewItems.
                if(node.Nodes.Count > 0)
                {
                    RecurseSubNodes(node, itemsList);
                }

                ItemXmlData category = new ItemXmlData();
                category.ItemName = node.Text.ToUpper();
                category.ItemDescription = node.FullPath.ToUpper();
                category.Placeable = false;
                category.TreeViewFullPath = node.FullPath;
                itemsList.Add(category);

                foreach (ItemXmlData item in (List<ItemXmlData>)node.Tag)
                {
                    ItemXmlData i = new ItemXmlData();
                    i = item;
                    i.TreeViewFullPath = node.FullPath;
                    i.Placeable = true;
                    itemsList.Add(i);
                }
            }
        }

        private void FormatDataGridViewItemsCategoryRows()
        {
            foreach (DataGridViewRow row in dataGridViewPayItems.Rows)
            {
                // Header rows carry Placeable false; item rows were set to true, so only headers
                // turn bold.
                if (!(bool)row.Cells["placeableDataGridViewCheckBoxColumn1"].Value)
                {
                    row.DefaultCellStyle.Font = new Font(dataGridViewPayItems.Font, FontStyle.Bold);
                }
            }
        }

        private void treeViewCategories_AfterSelect(object sender, TreeViewEventArgs e)
        {
            List<ItemXmlData> items = (List<ItemXmlData>)treeViewCategories.SelectedNode.Tag;

            dataGridViewItems.DataSource = items;

            // Locate the selected full path in the ItemDescription column in the dataGridViewPayItems
            TreeNode selectedNode = treeViewCategories.SelectedNode;
            // If no header row matches the selected path, row 0 is selected and scrolled to.
            int selectedIndex = 0;
            foreach(DataGridViewRow row in dataGridViewPayItems.Rows)
            {
                // Convert.ToString turns a null cell into an empty string, so ToUpper does not
                // throw on an empty description.
                if(Convert.ToString(row.Cells["itemDescriptionDataGridViewTextBoxColumn1"].Value).ToUpper() == selectedNode.FullPath.ToUpper() )
                {
                    selectedIndex = row.Index;
                    break;
                }
            }

            // Select the row and scroll to it
            dataGridViewPayItems.Rows[selectedIndex].Selected = true;
            // Scrolls so the matched header row is the first visible row, with its items below it.
            dataGridViewPayItems.FirstDisplayedScrollingRowIndex = selectedIndex;
        }

        private void dataGridViewItems_SelectionChanged(object sender, EventArgs e)
        {
            // SelectedRows can be empty, for example right after the DataSource is replaced, so
            // the adhoc grid is only updated when a row is selected.
            if (dataGridViewItems.SelectedRows.Count > 0)
            {
                ItemXmlData itemXmlData = (ItemXmlData)dataGridViewItems.SelectedRows[0].DataBoundItem;
                dataGridViewAdhocs.DataSource = itemXmlData.Adhocs;
            }
        }
    }
}
