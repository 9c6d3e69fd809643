/*
 * Drives a palette control that lists pay items from an XML item database and turns a chosen item
 * into drawing commands whose results are tagged with that item's data. The constructor builds a
 * category tree and a flat master list of header and item rows, binds the grid to that list, and
 * hooks command-end events on every document that becomes active. Tree selection, the text filter
 * and the pay-item search rebind the grid or move its selection, and the current row decides which
 * draw buttons and context-menu entries are enabled. Draw handlers check the alignment choice and
 * the layer, set the active layer, record the last entity and raise myCommand before queuing an
 * AutoCAD command, because a queued command runs only after the handler returns. When a command
 * ends with that flag up, ActiveDocument_EndCommand attaches XData and property sets for the
 * selected rows and alignment to the new entity, then lowers the flag.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using PELTELIN.CADD.Common.Xml.Data;
using Autodesk.AutoCAD.Internal;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace EntityManager20.User_Controls
{
    public partial class EntityManagerPalette : UserControl
    {
        #region Private and Public Fields
        /// <summary>
        /// Raised just before a palette handler queues a drawing command and lowered by
        /// ActiveDocument_EndCommand on the next command end or cancel, whichever command that is;
        /// while it is up, the next command end tags the newest entity.
        /// </summary>
        private bool myCommand = false;
        /// <summary>The last entity when myCommand was set: only a newer one was made by the command.</summary>
        private ObjectId lastEntityBeforeCommand;
        /// <summary>
        /// Folder that holds the external tool assemblies launched from the context menu; the Place
        /// Block Group and Pavement Marking handlers append their own relative dll paths to it.
        /// </summary>
        private static string PELTELINAppsFilePath = System.IO.Path.Combine(PELTELIN.CADD.Common.PELTELIN2027C3DEnvironment.LocalDirectoryReg, @"Apps\");
        /// <summary>
        /// Item database read once by the constructor; its categories feed both the tree and
        /// MasterItemsList.
        /// </summary>
        private static string EntityManagerItemDatabaseFilePath = System.IO.Path.Combine(PELTELIN.CADD.Common.PELTELIN2027C3DEnvironment.ProjectsDirectoryReg, "EntityManagerItemDatabase.xml");
        /// <summary>
        /// Static, so it is shared by every palette instance and only ever appended to here. The
        /// grid shows either this list itself or a filtered copy built from it, and each filter
        /// starts again from this list.
        /// </summary>
        public static List<ItemXmlData> MasterItemsList = new List<ItemXmlData>();
        /// <summary>
        /// Static item handed over to the queued InsertBlock command; it is assigned just before
        /// that command is sent.
        /// </summary>
        public static ItemXmlData ItemData = new ItemXmlData();
        #endregion

        public EntityManagerPalette()
        {
            // The steps below run in dependency order: the tree must exist before
            // LoadDataGridViewItems walks its nodes, and the grid must be bound before its rows
            // can be formatted.
            InitializeComponent();
            
            var xmlData = PELTELIN.CADD.Common.Xml.Data.EntityManagerItemXmlData.DeserializeEntityManagerItemXmlData(EntityManagerItemDatabaseFilePath);
            // Setting the first node as selected inside this call raises AfterSelect while
            // MasterItemsList is still empty, so the grid shows nothing until
            // LoadDataGridViewItems binds the full list.
            LoadTreeViewCategories(xmlData);
            LoadDataGridViewItems();
            FormatDataGridViewItemsCategoryRows();
            InitializeAlignmentsComboBox();

            // Autocomplete offers each pay item id once, taken only from placeable item rows;
            // category header rows are skipped by the Placeable test.
            List<string> itemnames = MasterItemsList.Where(item => item.Placeable == true).Select(item => item.PayItemId).ToList();
            itemnames = itemnames.Distinct().ToList();
            var autoCompleteCollection = new AutoCompleteStringCollection();
            autoCompleteCollection.AddRange(itemnames.ToArray());
            toolStripTextBoxPayItemSearch.AutoCompleteCustomSource = autoCompleteCollection;
            // Subscribes to the document active now and to each document as it becomes active, so
            // that drawing in any document reaches ActiveDocument_EndCommand (once per document).
            // A cancelled command ends there too.
            Application.DocumentManager.MdiActiveDocument.CommandEnded += ActiveDocument_EndCommand;
            // The same handler serves both events, so a cancelled drawing command still lowers
            // myCommand and can still tag an entity it managed to create.
            Application.DocumentManager.MdiActiveDocument.CommandCancelled += ActiveDocument_EndCommand;
            // Removing before adding keeps a document from collecting a second copy of each
            // handler when it is activated again.
            Application.DocumentManager.DocumentActivated += (sender, e) => { e.Document.CommandEnded -= ActiveDocument_EndCommand; e.Document.CommandEnded += ActiveDocument_EndCommand; e.Document.CommandCancelled -= ActiveDocument_EndCommand; e.Document.CommandCancelled += ActiveDocument_EndCommand; };
    }
        #region TreeView and DataGridView Methods          
        /// <summary>
        /// Each root category becomes a tree node whose Tag holds that category's item list;
        /// LoadDataGridViewItems and RecurseSubNodes later cast the Tag back to
        /// List&lt;ItemXmlData&gt;. At least one category is needed, since Nodes[0] is selected at
        /// the end.
        /// </summary>
        private void LoadTreeViewCategories(EntityManagerItemXmlData entityManagerXmlData)
        {
            foreach (CategoryXmlData category in entityManagerXmlData.Categories)
            {
                TreeNode node = new TreeNode();
                node.Text = category.Category;
                node.Tag = category.Items;
                RecurseSubCategories(category, node);
                treeViewCategories.Nodes.Add(node);
            }
            treeViewCategories.SelectedNode = treeViewCategories.Nodes[0];
        }

        /// <summary>
        /// Builds the subtree depth first, giving each child node its own item list as Tag, in the
        /// same shape the root loop uses.
        /// </summary>
        private static void RecurseSubCategories(CategoryXmlData categoryXmlData, TreeNode treeNode)
        {
            foreach (CategoryXmlData subCategory in categoryXmlData.SubCategories)
            {
                TreeNode node = new TreeNode();
                node.Text = subCategory.Category;
                node.Tag = subCategory.Items;
                // The count test only avoids a call that would find nothing to loop over.
                if (subCategory.SubCategories.Count > 0)
                {
                    RecurseSubCategories(subCategory, node);
                }
                treeNode.Nodes.Add(node);
            }
        }

        /// <summary>
        /// Flattens the tree into MasterItemsList, producing one non-placeable header row per node
        /// followed by that node's items marked placeable. Descendants are added before the root's
        /// own header, so for a root Roadway with child Curbs the order is CURBS header, Curbs
        /// items, ROADWAY header, Roadway items; AfterSelect re-sorts by path when a node is
        /// chosen.
        /// </summary>
        private void LoadDataGridViewItems()
        {
            foreach (TreeNode node in treeViewCategories.Nodes)
            {
                RecurseSubNodes(node, MasterItemsList);
                var item = new ItemXmlData();
                item.ItemName = node.Text.ToUpper();
                // Header rows carry the upper-cased tree path as their description, for example
                // ROADWAY\CURBS with the TreeView's default backslash separator.
                item.ItemDescription = node.FullPath.ToUpper();
                item.Placeable = false;
                item.TreeViewFullPath = node.FullPath;
                MasterItemsList.Add(item);
                foreach (ItemXmlData itemXmlData in (List<ItemXmlData>)node.Tag)
                {
                    ItemXmlData item2 = new ItemXmlData();
                    item2 = itemXmlData;
                    // Each item is stamped with its node's path, which is the key AfterSelect
                    // filters and sorts on.
                    item2.TreeViewFullPath = node.FullPath;
                    item2.Placeable = true;
                    MasterItemsList.Add(item2);
                }

            }
            // Binding the full master list shows every header and item row until a node is chosen
            // or a filter runs.
            dataGridViewItems.DataSource = MasterItemsList;
        }

        /// <summary>
        /// Same flattening as LoadDataGridViewItems for one subtree, recursing into a node's
        /// children before adding that node's own header row and items, which gives a post-order
        /// sequence.
        /// </summary>
        private static void RecurseSubNodes(TreeNode treeNode, List<ItemXmlData> itemsList)
        {
            foreach (TreeNode node in treeNode.Nodes)
            {
                
                if (node.Nodes.Count > 0)
                {
                    RecurseSubNodes(node, itemsList);
                }
                ItemXmlData item = new ItemXmlData();
                item.ItemName = node.Text.ToUpper();
                item.ItemDescription = node.FullPath.ToUpper();
                item.Placeable = false;
                item.TreeViewFullPath = node.FullPath;
                itemsList.Add(item);
                foreach(ItemXmlData itemXmlData in (List<ItemXmlData>)node.Tag)
                {
                    ItemXmlData item2 = new ItemXmlData();
                    item2 = itemXmlData;
                    item2.TreeViewFullPath = node.FullPath;
                    item2.Placeable = true;
                    itemsList.Add(item2);
                }

            }
        }

        /// <summary>
        /// Reads the hidden Placeable column by name to find header rows and sets their font style
        /// explicitly. The styling is applied to the rows that exist at this moment; grids rebound
        /// later produce new rows.
        /// </summary>
        private void FormatDataGridViewItemsCategoryRows()
        {
            foreach (DataGridViewRow row in dataGridViewItems.Rows)
            {
                if (!(bool)row.Cells["placeableDataGridViewCheckBoxColumn"].Value)
                {
                    row.DefaultCellStyle.Font = new Font(dataGridViewItems.Font, FontStyle.Regular);
                }
            }
        }
        #endregion

        #region DrawingOptions Methods
        /// <summary>
        /// Puts None at index 0 ahead of the alignment names. Every placing handler tests
        /// SelectedIndex == 0 to refuse work while None is chosen, and ActiveDocument_EndCommand
        /// turns None into an empty alignment string.
        /// </summary>
        internal void InitializeAlignmentsComboBox()
        {
            var alignments = GetAlignments();
            toolStripComboBoxAlignments.Items.Clear();
            toolStripComboBoxAlignments.Items.Add("None");
            foreach (Alignment alignment in alignments)
            {
                toolStripComboBoxAlignments.Items.Add(alignment.Name);
                // Disposing here is what closes each alignment that GetAlignments opened.
                alignment.Dispose();
            }
            toolStripComboBoxAlignments.SelectedItem = "None";
        }

        /// <summary>
        /// Returns the alignments sorted by name, so the combo box order matches this list. They
        /// are opened for read outside the transaction, which ends on return, so they stay
        /// readable; the caller closes them (Dispose).
        /// </summary>
        internal static List<Alignment> GetAlignments()
        {
            List<Alignment> alignments = new List<Alignment>();
            // The database comes from the AutoCAD active document and the ids from the Civil
            // active document; both are taken to mean the same drawing.
            var database = Application.DocumentManager.MdiActiveDocument.Database;
            var alignmentsIds = CivilApplication.ActiveDocument.GetAlignmentIds();
            Alignment alignment;
            using (Transaction transaction = database.TransactionManager.StartTransaction())
            {
                foreach (ObjectId alignmentId in alignmentsIds)
                {
                    alignment = (Alignment)alignmentId.Open(OpenMode.ForRead);
                    alignments.Add(alignment);
                }
                transaction.Commit();
            }
            // Sorting by name means the combo box lists alignments alphabetically rather than in
            // database order.
            alignments = alignments.OrderBy(x => x.Name).ToList();
            return alignments;
        }

        /// <summary>
        /// Uses the first selected row only. An item with a block name can only be inserted as a
        /// block, so every draw tool is disabled and Insert Block enabled; any other item gets the
        /// reverse. With no selected row the buttons keep their previous state.
        /// </summary>
        private void ActivateAllowableDrawingOptions()
        {
            if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var row = dataGridViewItems.SelectedRows[0];
                var item = (ItemXmlData)row.DataBoundItem;
                if (!String.IsNullOrEmpty(item.Block))
                {
                    toolStripButtonDrawLine.Enabled = false;
                    toolStripButtonDrawPolyline.Enabled = false;
                    toolStripButtonDrawPolygon.Enabled = false;
                    toolStripButtonDrawRectangle.Enabled = false;
                    toolStripButtonDrawArc.Enabled = false;
                    toolStripButtonDrawCircle.Enabled = false;
                    toolStripButtonDrawEllipse.Enabled = false;
                    toolStripButtonDrawEllipseArc.Enabled = false;
                    toolStripButtonDrawOffset.Enabled = false;
                    toolStripButtonDrawMLine.Enabled = false;
                    toolStripButtonDrawSpline.Enabled = false;
                    toolStripButtonInsertBlock.Enabled = true;
                }
                else
                {
                    toolStripButtonDrawLine.Enabled = true;
                    toolStripButtonDrawPolyline.Enabled = true;
                    toolStripButtonDrawPolygon.Enabled = true;
                    toolStripButtonDrawRectangle.Enabled = true;
                    toolStripButtonDrawArc.Enabled = true;
                    toolStripButtonDrawCircle.Enabled = true;
                    toolStripButtonDrawEllipse.Enabled = true;
                    toolStripButtonDrawEllipseArc.Enabled = true;
                    toolStripButtonDrawOffset.Enabled = true;
                    toolStripButtonDrawMLine.Enabled = true;
                    toolStripButtonDrawSpline.Enabled = true;
                    toolStripButtonInsertBlock.Enabled = false;
                }
            }
        }
        #endregion  

        #region Event Handlers       
        /// <summary>
        /// The file name chosen in the dialog is passed straight to FavoritePayItemsPalette;
        /// nothing is read here when the dialog is cancelled.
        /// </summary>
        private void openFavoritesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DialogResult dr = openFileDialogFavorites.ShowDialog();
            if (dr == DialogResult.OK)
            {
                FavoritePayItemsPalette.LoadFavorites(openFileDialogFavorites.FileName);
            }
        }

        private void saveFavoritesToolStripMenuItem_Click(object sender, EventArgs e)
        {
            DialogResult dr = saveFileDialogFavorites.ShowDialog();
            if (dr == DialogResult.OK)
            {
                FavoritePayItemsPalette.SaveFavorites(saveFileDialogFavorites.FileName);
            }
        }

        #region DrawingTools
        /// <summary>
        /// Queues the AssignPayItems command only once an alignment is chosen and a row is
        /// selected. The selection is read through the static EntityManager20.entityManagerPalette
        /// instance rather than this control's own grid field.
        /// </summary>
        private void toolStripButtonAssignPayitems_Click(object sender, EventArgs e)
        {
            if (toolStripComboBoxAlignments.SelectedIndex == 0)
            {
                MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
            else if (EntityManager20.entityManagerPalette.dataGridViewItems.SelectedRows.Count > 0)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                var ed = doc.Editor;
                // The trailing space submits the command, and the remaining arguments activate the
                // document, leave other documents alone and echo the command; the command runs
                // after this handler returns.
                doc.SendStringToExecute("AssignPayItems ", true, false, true);
            }
            else
            {
                MessageBox.Show("No Pay Item(s) Selected!", "Assign Pay Item(s)", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
        }

        /// <summary>
        /// Same guards as Assign: an alignment other than None and at least one selected row are
        /// needed before ReplacePayItems is queued.
        /// </summary>
        private void toolStripButtonReplacePayitems_Click(object sender, EventArgs e)
        {
            if (toolStripComboBoxAlignments.SelectedIndex == 0)
            {
                MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
            else if (EntityManager20.entityManagerPalette.dataGridViewItems.SelectedRows.Count > 0)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                doc.SendStringToExecute("ReplacePayItems ", true, false, true);
            }
            else
            {
                MessageBox.Show("No Pay Item(s) Selected!", "Replace Pay Item(s)", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
        }
        /// <summary>
        /// Same guards again, but the selection is read from this control's own grid before
        /// FillClosedRegionWithHatch is queued.
        /// </summary>
        private void toolStripButtonFillRegion_Click(object sender, EventArgs e)
        {
            if (toolStripComboBoxAlignments.SelectedIndex == 0)
            {
                MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
            else if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                doc.SendStringToExecute("FillClosedRegionWithHatch ", true, false, true);
            }
            else
            {
                MessageBox.Show("No Pay Item(s) Selected!", "Fill Region with Hatch", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
        }
        /// <summary>
        /// Remove, Edit and Match Properties queue their commands with no alignment or selection
        /// check; any prompting happens inside those commands.
        /// </summary>
        private void toolStripButtonRemovePayitems_Click(object sender, EventArgs e)
        {         
            var doc = Application.DocumentManager.MdiActiveDocument;            
            doc.SendStringToExecute("RemovePayItems ", true, false, true);
        }

        private void toolStripButtonEditPayitems_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("EditItemAttributes ", true, false, true);
        }

        private void toolStripButtonMatchProperties_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("MatchProperties ", true, false, true);
        }
        #endregion
        #region Hightlight Area/Label tools
        /// <summary>
        /// Highlights the chosen entities in place without changing their data. Ids that do not
        /// open as entities are skipped, yet the closing message still reports the whole selection
        /// count.
        /// </summary>
        private void iDAreaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;
            var db = doc.Database;

            var selectionSet = SelectionManager.SelectEntities("Select Entity(s): ", false).ToList();
            // An empty selection ends the handler before any transaction is started.
            if (selectionSet.Count <= 0)
            {
                ed.WriteMessage($"{'\n'}No entities selected.");
                return;
            }

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                foreach (var objectId in selectionSet)
                {
                    var entity = tr.GetObject(objectId, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity;
                    if (entity != null)
                    {
                        // Upgrade the entity to read and write mode.
                        entity.UpgradeOpen();                        
                        // Highlight the selected entities.                       
                        entity.Highlight();
                    }
                }

                // Committing ends the transaction opened to read the entities; the highlight
                // itself is a display state on each entity.
                tr.Commit();
            }
            ed.WriteMessage($"{'\n'}Highlighted {selectionSet.Count} entities.");
        }

        private void deleteHatchAreaLabelToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }

        private void findAreaByIDToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }
        #endregion
        #region Highlight Objects with Pay Items tools

        /// <summary>
        /// Each highlight menu entry only queues the matching command; the selection of objects and
        /// the highlighting happen in those commands.
        /// </summary>
        private void highlightObjectsWithPayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("HighlightObjectsWithPayItems ", true, false, true);
        }

        private void highlightObjectsWithOldPayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("HighlightObjectsWithOldPayItems ", true, false, true);
        }

        private void highlightObjectsWithNewPayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("HighlightObjectsWithNewPayItems ", true, false, true);
        }

        private void hightlightObjectsWithoutPayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("HighlightObjectsWithoutPayItems ", true, false, true);
        }

        private void highlightObjectsWithSelectedPayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("HighlightObjectsWithSelectedPayItems ", true, false, true);
        }

        private void clearHightlightsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            doc.SendStringToExecute("ClearHighlights ", true, false, true);
        }
        #endregion
        #region Data Grid View Methods
        /// <summary>
        /// Shows the chosen node's rows and all rows beneath it by matching on a case-insensitive
        /// path prefix, then sorts by path. OrderBy is stable, so within one path the header row
        /// stays ahead of its items, as it was added first.
        /// </summary>
        private void treeViewCategories_AfterSelect(object sender, TreeViewEventArgs e)
        {
            try
            {
                var selectedNode = treeViewCategories.SelectedNode;
                List<ItemXmlData> filteredList = MasterItemsList.Where(item => item.TreeViewFullPath.ToLower().StartsWith(selectedNode.FullPath.ToLower())).OrderBy(item => item.TreeViewFullPath).ToList();
                dataGridViewItems.DataSource = filteredList;
                // Selecting the first row raises SelectionChanged, which sets the draw buttons for
                // that row. With an empty result Rows[0] throws and the catch leaves the grid
                // bound to the empty list.
                dataGridViewItems.Rows[0].Selected = true;
            }
            catch (Exception ex)
            {
                var message = ex.Message;
            }
        }

        private void dataGridViewItems_SelectionChanged(object sender, EventArgs e)
        {
            // Every selection change, from the mouse or from code, re-applies the block versus
            // draw-tool button rule.
            ActivateAllowableDrawingOptions();
        }

        private void dataGridViewItems_Click(object sender, EventArgs e)
        {
            if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var row = dataGridViewItems.SelectedRows[0];
                var item = (ItemXmlData)row.DataBoundItem;
            }
        }

        /// <summary>
        /// A right click does two separate things depending on where it lands: on a header it opens
        /// a menu of column visibility toggles, and on a data row it selects that row and opens the
        /// pay-item context menu.
        /// </summary>
        private void dataGridViewItems_MouseClick(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {               
                if (dataGridViewItems.HitTest(e.X, e.Y).Type == DataGridViewHitTestType.ColumnHeader || dataGridViewItems.HitTest(e.X, e.Y).Type == DataGridViewHitTestType.TopLeftHeader)
                {
                    // A new menu is built on each header click, with one checked entry for each
                    // visible column.
                    ContextMenuStrip ctxMenu = new ContextMenuStrip();

                    foreach(DataGridViewColumn column in dataGridViewItems.Columns)
                    {
                        var item = new ToolStripMenuItem();
                        item.Text = column.HeaderText;
                        item.Checked = column.Visible;
                        item.Click += (object obj, EventArgs ea) =>
                        {
                            // The toggle inverts the column from the item's check state: a visible
                            // column shows checked, a click hides it and clears the check. The
                            // menu is then shown again so several columns can be toggled in a row.
                            column.Visible = !item.Checked;
                            item.Checked = column.Visible;
                            dataGridViewItems.Columns[column.Index].Visible = column.Visible;
                            ctxMenu.Show(dataGridViewItems, e.Location);
                        };
                        ctxMenu.Items.Add(item);
                    }
                    ctxMenu.Show(dataGridViewItems, e.Location);

                }


                // A header click has row index -1, so the row branch below does not run for it.
                var rowIndex = dataGridViewItems.HitTest(e.X, e.Y).RowIndex;
                if (rowIndex >= 0)
                {
                    // The right-clicked row replaces any previous selection, so the context menu
                    // always acts on the row under the cursor.
                    dataGridViewItems.ClearSelection();
                    dataGridViewItems.Rows[rowIndex].Selected = true;

                    ItemXmlData itemXmlDataRV = (ItemXmlData)dataGridViewItems.Rows[rowIndex].DataBoundItem;
                    // The unit of measure type decides the linear entries, and a non-blank Block
                    // decides the block entries.
                    UnitOfMeasureXmlData unitOfMeasureXmlData = UnitsOfMeasureXmlData.GetUnitOfMeasure(itemXmlDataRV.UnitOfMeasure);
                    bool blockInDatatable = (!string.IsNullOrWhiteSpace(itemXmlDataRV.Block));
                    // Each item is disabled first and then enabled by the first branch that
                    // matches its text, which ToString returns for menu items. Any label other
                    // than Place Pavement Marking and Place Block Group, separators included, is
                    // enabled through one branch or another, so only those two depend on the row's
                    // data.
                    foreach (var v in contextMenuStripPayItems.Items)
                    {                        
                        string label = v.ToString();
                        ((ToolStripItem)v).Enabled = false;
                        if (label == "Place Polyline" && unitOfMeasureXmlData.Type == "Linear")
                        {
                            ((ToolStripItem)v).Enabled = true;
                        }
                        else if (label == "Place Block" & blockInDatatable)
                        {
                            ((ToolStripItem)v).Enabled = true;
                        }
                        else if (label == "Place Block Group" & blockInDatatable)
                        {
                            ((ToolStripItem)v).Enabled = true;
                        }
                        else if (label == "Place Pavement Marking" && unitOfMeasureXmlData.Type == "Linear")
                        {
                            ((ToolStripItem)v).Enabled = true;
                        }
                        else if (label != "Place Pavement Marking" && label != "Place Block Group")
                        {
                            ((ToolStripItem)v).Enabled = true;
                        }
                    }

                    // The menu opens at the click point in grid coordinates.
                    contextMenuStripPayItems.Show(dataGridViewItems, new System.Drawing.Point(e.X, e.Y));
                }
            }
        }

        /// <summary>
        /// A left double-click places the clicked item directly: Linear items start a polyline and
        /// items with a block start InsertBlock, both on the item's layer. Header rows, missing
        /// layers and a None alignment stop before anything is queued.
        /// </summary>
        private void dataGridViewItems_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;            
            if (e.Button == MouseButtons.Left)
            {
                if (toolStripComboBoxAlignments.SelectedIndex == 0)
                {
                    MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                }
                else
                {
                    var rowIndex = dataGridViewItems.HitTest(e.X, e.Y).RowIndex;
                    if (rowIndex >= 0)
                    {
                        dataGridViewItems.ClearSelection();
                        dataGridViewItems.Rows[rowIndex].Selected = true;
                        ItemXmlData itemXmlDataDC = (ItemXmlData)dataGridViewItems.Rows[rowIndex].DataBoundItem;
                        if (itemXmlDataDC.Placeable)
                        {
                            bool layerExists = Layers.IsLayerInActiveDocument(itemXmlDataDC.Layer);
                            if (layerExists)
                            {
                                // The flag is set only when a command is queued: an item that is
                                // neither Linear nor has a block queues nothing.
                                UnitOfMeasureXmlData uomDataDC = UnitsOfMeasureXmlData.GetUnitOfMeasure(itemXmlDataDC.UnitOfMeasure);
                                bool blockInDatatable = (!string.IsNullOrWhiteSpace(itemXmlDataDC.Block));
                                myCommand = uomDataDC.Type == "Linear" || blockInDatatable;
                                // The snapshot is taken before the command is queued, so
                                // EndCommand can tell a newly created entity from one that already
                                // existed.
                                lastEntityBeforeCommand = Utils.EntLast();
                                if (uomDataDC.Type == "Linear")
                                {
                                    Layers.SetActiveLayer(itemXmlDataDC.Layer);
                                    doc.SendStringToExecute("_.POLYLINE ", true, false, true);
                                }
                                else if (blockInDatatable)
                                {
                                        // A block missing from the drawing is imported from the
                                        // library first; when the library lacks it, the flag is
                                        // lowered and nothing is queued.
                                        bool blockExists = Blocks.IsBlockInActiveDocument(itemXmlDataDC.Block);
                                        Layers.SetActiveLayer(itemXmlDataDC.Layer);
                                        if(!blockExists)
                                        {
                                            BlockFileXmlData blockFileXmlData = Blocks.GetLibraryBlock(itemXmlDataDC.Block);
                                            if(blockFileXmlData != null)
                                            {
                                                Blocks.ImportBlock(blockFileXmlData.FileName, itemXmlDataDC.Block);
                                            }
                                            else
                                            {
                                                MessageBox.Show($"Block \"{itemXmlDataDC.Block}\" Not Found in PELTELIN Block Library.", "Insert Block", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                                            myCommand = false;
                                            return;
                                            }                                        
                                        }                                        
                                        // The static ItemData is set only after the block is known
                                        // to be available, just before InsertBlock is queued.
                                        ItemData = itemXmlDataDC;                                        
                                        doc.SendStringToExecute("InsertBlock ", true, false, true);                                  
                                }
                            }
                            else
                            {
                                MessageBox.Show($"Layer \"{itemXmlDataDC.Layer}\" Not Found in Active Drawing.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                            }
                        }
                    }
                }
            }
        }

        #endregion

        #region Context Menu Handlers
        /// <summary>
        /// Queues a polyline on the selected item's layer with the same alignment, placeable and
        /// layer checks as the draw buttons.
        /// </summary>
        private void placePolylineToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            if (toolStripComboBoxAlignments.SelectedIndex == 0)
            {
                MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
            else if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var row = dataGridViewItems.SelectedRows[0];
                var item = (ItemXmlData)row.DataBoundItem;
                if (item != null)
                {
                    if (item.Placeable)
                    {
                        bool layerExists = Layers.IsLayerInActiveDocument(item.Layer);
                        if (layerExists)
                        {
                            // Flag and last-entity snapshot come before the command is sent, since
                            // the command runs only after this handler returns.
                            myCommand = true;
                            lastEntityBeforeCommand = Utils.EntLast();
                            Layers.SetActiveLayer(item.Layer);
                            doc.SendStringToExecute("_.POLYLINE ", true, false, true);
                        }
                        else
                        {
                            MessageBox.Show($"Layer \"{item.Layer}\" Not Found in Active Drawing.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Same flow as the Insert Block draw button: check the alignment, placeable flag and
        /// layer, import the block if the drawing lacks it, then queue InsertBlock.
        /// </summary>
        private void placeBlockToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;
            if (toolStripComboBoxAlignments.SelectedIndex == 0)
            {
                MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
            else if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var row = dataGridViewItems.SelectedRows[0];
                var item = (ItemXmlData)row.DataBoundItem;
                if (item != null)
                {
                    if (item.Placeable)
                    {
                        bool layerExists = Layers.IsLayerInActiveDocument(item.Layer);
                        if (layerExists)
                        {
                            myCommand = true;
                            lastEntityBeforeCommand = Utils.EntLast();
                            Layers.SetActiveLayer(item.Layer);
                            bool blockExists = Blocks.IsBlockInActiveDocument(item.Block);
                            if (!blockExists)
                            {
                                BlockFileXmlData blockFileXmlData = Blocks.GetLibraryBlock(item.Block);
                                if (blockFileXmlData != null)
                                {
                                    Blocks.ImportBlock(blockFileXmlData.FileName, item.Block);
                                }
                                else
                                {
                                    MessageBox.Show($"Block \"{item.Block}\" Not Found in PELTELIN Block Library.", "Insert Block", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                                    // Lowering the flag here matters because it was already raised
                                    // above, and with no command queued nothing else would lower
                                    // it for this attempt.
                                    myCommand = false;
                                    return;
                                }
                            }
                            ItemData = item;
                            doc.SendStringToExecute("InsertBlock ", true, false, true);
                        }
                        else
                        {
                            MessageBox.Show($"Layer \"{item.Layer}\" Not Found in Active Drawing.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Sends every selected row to the external Place Block Group tool as text in the form
        /// PayItemId; ItemDescription, for example A1; CURB.
        /// </summary>
        private void placeBlockGroupToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string assemblyFilePath = System.IO.Path.Combine(PELTELINAppsFilePath, "PlaceBlockGroup\\PlaceBlockGroupCore.dll");
            List<string> userPayItemSelection = new List<string>();
            if (dataGridViewItems.SelectedRows.Count > 0)
            {
                foreach (DataGridViewRow row in dataGridViewItems.SelectedRows)
                {
                    var item = (ItemXmlData)row.DataBoundItem;
                    userPayItemSelection.Add($"{item.PayItemId}; {item.ItemDescription}");
                }
            }
            else
            {
                MessageBox.Show("No Pay Items Selected.\n\nPlease select pay item(s) and try again", "Place block Group", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                return;
            }
            ExternalApplicationLauncher.LaunchPlaceBlockGroup(assemblyFilePath, userPayItemSelection);
        }

        /// <summary>
        /// Unlike Place Block Group, only the first selected row's pay item id is sent to the
        /// pavement marking tool.
        /// </summary>
        private void placePavementMarkingToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string payItem = string.Empty;
            string assemblyFilePath = System.IO.Path.Combine(PELTELINAppsFilePath, "PavementMarking\\PavementMarkingToolsCore.dll");
            if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var itemXmlData = (ItemXmlData)dataGridViewItems.SelectedRows[0].DataBoundItem;                
                payItem = itemXmlData.PayItemId;
            }
            else
            {
                MessageBox.Show("No Pay Items Selected.\n\nPlease select pay item(s) and try again", "Place block Group", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                return;
            }
            ExternalApplicationLauncher.LaunchPavementMarkingTools(assemblyFilePath, payItem);
        }

        /// <summary>
        /// Context-menu Assign and Replace queue their commands with no alignment check, unlike the
        /// toolbar buttons; they need only a selected row.
        /// </summary>
        private void assignPayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (EntityManager20.entityManagerPalette.dataGridViewItems.SelectedRows.Count > 0)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                var ed = doc.Editor;
                doc.SendStringToExecute("AssignPayItems ", true, false, true);
            }
        }

        private void replacePayItemsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (EntityManager20.entityManagerPalette.dataGridViewItems.SelectedRows.Count > 0)
            {
                var doc = Application.DocumentManager.MdiActiveDocument;
                var ed = doc.Editor;
                doc.SendStringToExecute("ReplacePayItems ", true, false, true);
            }
        }

        /// <summary>
        /// Hands every selected row object to the favorites palette in one call; with nothing
        /// selected nothing is sent.
        /// </summary>
        private void addToFavoritesListToolStripMenuItem_Click(object sender, EventArgs e)
        {
            List<ItemXmlData> selectedRows = new List<ItemXmlData>();
            if (dataGridViewItems.SelectedRows.Count > 0)
            {
                foreach (DataGridViewRow row in dataGridViewItems.SelectedRows)
                {
                    selectedRows.Add((ItemXmlData)row.DataBoundItem);
                }
                FavoritePayItemsPalette.AddToFavoritesList(selectedRows);
            }
        }
        #endregion
        #region filter handlers
        /// <summary>
        /// Case-insensitive substring match on either description, keeping only rows with a pay
        /// item id, which drops header rows, and sorting by pay item id. For example a filter of
        /// curb matches CONCRETE CURB in either field.
        /// </summary>
        private void FilterItems()
        {
            string textFilter = toolStripTextBoxFilter.Text.ToLower();
            List<ItemXmlData> filteredList = MasterItemsList.Where(item => (item.ItemDescription.ToLower().Contains(textFilter) || item.PayItemDescription.ToLower().Contains(textFilter)) && !String.IsNullOrWhiteSpace(item.PayItemId)).OrderBy(item => item.PayItemId).ToList();
            dataGridViewItems.DataSource = filteredList;
        }

        /// <summary>
        /// Clearing the text raises TextChanged first, which runs FilterItems with an empty filter;
        /// the next line then rebinds the full master list, which is what remains shown.
        /// </summary>
        private void toolStripTextBoxFilter_MouseDown(object sender, MouseEventArgs e)
        {
            toolStripTextBoxFilter.Text = "";
            dataGridViewItems.DataSource = MasterItemsList;
        }

        private void toolStripTextBoxFilter_TextChanged(object sender, EventArgs e)
        {
            // Restoring the placeholder on Leave also raises TextChanged, and this test keeps that
            // from filtering on the placeholder text.
            if (toolStripTextBoxFilter.Text != "Text Filter")
            {
                FilterItems();
            }
        }

        private void toolStripTextBoxFilter_Leave(object sender, EventArgs e)
        {
            toolStripTextBoxFilter.Text = "Text Filter";
        }

        /// <summary>
        /// Selects and scrolls to the first grid row, in current display order, whose pay item id
        /// starts with the trimmed text; the match is case-sensitive, and an empty text matches the
        /// first row.
        /// </summary>
        private void FindByPayItem()
        {
            string payItemSearch = toolStripTextBoxPayItemSearch.Text.Trim();
            for (int i = 0; i < dataGridViewItems.RowCount; i++)
            {
                var row = dataGridViewItems.Rows[i];
                string payItem = (string)row.Cells["payItemIdDataGridViewTextBoxColumn"].Value;
                if (payItem.StartsWith(payItemSearch))
                {

                    dataGridViewItems.ClearSelection();
                    row.Selected = true;
                    dataGridViewItems.FirstDisplayedScrollingRowIndex = i;
                    return;
                }
            }
        }

        private void toolStripTextBoxPayItemSearch_MouseDown(object sender, MouseEventArgs e)
        {
            toolStripTextBoxPayItemSearch.Text = "";
            // As with the text filter, the full master list is rebound whenever the search box is
            // clicked.
            dataGridViewItems.DataSource = MasterItemsList;
        }

        private void toolStripTextBoxPayItemSearch_TextChanged(object sender, EventArgs e)
        {
            // This handler has no placeholder test, so restoring the placeholder on Leave also
            // runs a search for it.
            FindByPayItem();
        }

        private void toolStripTextBoxPayItemSearch_Leave(object sender, EventArgs e)
        {
            toolStripTextBoxPayItemSearch.Text = "Pay Item Search";
        }

        /// <summary>
        /// Restoring both placeholders raises their TextChanged handlers before the full list is
        /// rebound and scrolled back to the first row.
        /// </summary>
        private void toolStripButtonClearFilters_Click(object sender, EventArgs e)
        {
            toolStripTextBoxFilter.Text = "Text Filter";
            toolStripTextBoxPayItemSearch.Text = "Pay Item Search";
            dataGridViewItems.DataSource = MasterItemsList;
            dataGridViewItems.FirstDisplayedScrollingRowIndex = 0;
        }

        #endregion


        /// <summary>
        /// Shared Click handler for every bottom-toolbar button; the command is chosen by the
        /// sender's designer Name. The underscore and dot prefixes ask for the English, built-in
        /// form of each command.
        /// </summary>
        private void toolStripButtonDraw_Click(object sender, EventArgs e)
        {
            Autodesk.AutoCAD.ApplicationServices.Document doc = Application.DocumentManager.MdiActiveDocument;            
            var ed = doc.Editor;

            if (toolStripComboBoxAlignments.SelectedIndex == 0)
            {
                MessageBox.Show("Alignment Not Selected!\n\nPlease select alignment from dropdown and try again.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
            }
            else if (dataGridViewItems.SelectedRows.Count > 0)
            {
                var row = dataGridViewItems.SelectedRows[0];
                var item = (ItemXmlData)row.DataBoundItem;
                if (item != null)
                {
                    if (item.Placeable)
                    {
                        bool layerExists = Layers.IsLayerInActiveDocument(item.Layer);
                        if (layerExists)
                        {
                            // Raised for every tool before the switch, so the EndCommand that
                            // follows the queued command tags its result.
                            myCommand = true;
                            lastEntityBeforeCommand = Utils.EntLast();
                            Layers.SetActiveLayer(item.Layer);
                            switch (((ToolStripButton)sender).Name)
                            {
                                case "toolStripButtonDrawLine":
                                    doc.SendStringToExecute("_.LINE ", true, false, true);
                                    break;
                                case "toolStripButtonDrawPolyline":
                                    doc.SendStringToExecute("_.POLYLINE ", true, false, true);
                                    break;
                                case "toolStripButtonDrawPolygon":
                                    doc.SendStringToExecute("_.POLYGON ", true, false, true);
                                    break;
                                case "toolStripButtonDrawRectangle":
                                    doc.SendStringToExecute("_.RECTANGLE ", true, false, true);
                                    break;
                                case "toolStripButtonDrawArc":
                                    doc.SendStringToExecute("_.ARC ", true, false, true);
                                    break;
                                case "toolStripButtonDrawCircle":
                                    doc.SendStringToExecute("_.CIRCLE ", true, false, true);
                                    break;
                                case "toolStripButtonDrawEllipse":
                                    doc.SendStringToExecute("_.ELLIPSE ", true, false, true);
                                    break;
                                case "toolStripButtonDrawEllipseArc":
                                    // The _A option starts ELLIPSE directly in its arc mode, which
                                    // is how the Ellipse Arc button differs from the Ellipse
                                    // button.
                                    doc.SendStringToExecute("_.ELLIPSE _A ", true, false, true);
                                    break;
                                case "toolStripButtonDrawOffset":
                                    doc.SendStringToExecute("_.OFFSET ", true, false, true);
                                    break;
                                case "toolStripButtonDrawMLine":
                                    doc.SendStringToExecute("_.MLINE ", true, false, true);
                                    break;
                                case "toolStripButtonDrawSpline":
                                    doc.SendStringToExecute("_.SPLINE ", true, false, true);
                                    break;
                                // This branch follows the same import-then-queue steps as the
                                // Place Block menu entry.
                                case "toolStripButtonInsertBlock":
                                    bool blockExists = Blocks.IsBlockInActiveDocument(item.Block);
                                    if (!blockExists)
                                    {
                                        BlockFileXmlData blockFileXmlData = Blocks.GetLibraryBlock(item.Block);
                                        if (blockFileXmlData != null)
                                        {
                                            Blocks.ImportBlock(blockFileXmlData.FileName, item.Block);
                                        }
                                        else
                                        {
                                            MessageBox.Show($"Block \"{item.Block}\" Not Found in PELTELIN Block Library.", "Insert Block", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                                            myCommand = false;
                                            return;
                                        }
                                    }
                                    ItemData = item;
                                    doc.SendStringToExecute("InsertBlock ", true, false, true);
                                    break;
                                default:
                                    break;
                            }
                        }
                        else
                        {
                            MessageBox.Show($"Layer \"{item.Layer}\" Not Found in Active Drawing.", "Entity Manager 2.0", MessageBoxButtons.OK, MessageBoxIcon.Error);//Message Box
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Runs at the end of every command in a hooked document, including commands the palette
        /// did not start; only a raised flag leads to tagging.
        /// </summary>
        private void ActiveDocument_EndCommand(object sender, CommandEventArgs e)
        {
            List<ItemXmlData> selectedRows = new List<ItemXmlData>();
            List<ObjectId> objectIds = new List<ObjectId>();
            if (myCommand)
            {
                // Only the single last entity is tagged. A command that creates several objects
                // has data attached to the final one alone, and one that creates none tags nothing.
                var objectId = Utils.EntLast();
                // The entity counts as new only when it differs from the snapshot taken before the
                // command was queued; a command that created nothing leaves EntLast unchanged, so
                // nothing is tagged.
                if (objectId.IsValid && objectId != lastEntityBeforeCommand)
                {
                    objectIds.Add(objectId);
                    // The alignment text is stored as empty when None is chosen.
                    string alignment = toolStripComboBoxAlignments.Text == "None" ? "" : toolStripComboBoxAlignments.Text;
                    // The grid's selected rows are read at command end, not when the command was
                    // queued, so the selection at that moment decides which items are attached.
                    foreach (DataGridViewRow row in dataGridViewItems.SelectedRows)
                    {
                        selectedRows.Add((ItemXmlData)row.DataBoundItem);
                    }
                    // XData and property sets are written from the same ids, items and alignment,
                    // so both record the same data.
                    XDataManager.AddXDataToObjects(objectIds, selectedRows, alignment);
                    PropertySetManager.AddPropertySetToObjects(objectIds, selectedRows, alignment);
                }
            }
            // The flag is lowered on every command end, so one queued command tags at most one
            // result.
            myCommand = false;
        }
        #endregion
    }
}
