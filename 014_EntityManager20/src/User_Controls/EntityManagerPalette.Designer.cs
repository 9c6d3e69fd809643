namespace EntityManager20.User_Controls
{
    partial class EntityManagerPalette
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(EntityManagerPalette));
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.treeViewCategories = new System.Windows.Forms.TreeView();
            this.toolStripTop = new System.Windows.Forms.ToolStrip();
            this.toolStripDropDownButtonFile = new System.Windows.Forms.ToolStripDropDownButton();
            this.openFavoritesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.saveFavoritesToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripButtonAssignPayitems = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonReplacePayitems = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonFillRegion = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonRemovePayitems = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonEditPayitems = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonMatchProperties = new System.Windows.Forms.ToolStripButton();
            this.toolStripDropDownButtonLabelEntity = new System.Windows.Forms.ToolStripDropDownButton();
            this.iDAreaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.deleteHatchAreaLabelToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.findAreaByIDToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripDropDownButtonHighlightOptions = new System.Windows.Forms.ToolStripDropDownButton();
            this.highlightObjectsWithPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.clearHightlightsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.dataGridViewItems = new System.Windows.Forms.DataGridView();
            this.itemNameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.itemDescriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.payItemIdDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.payItemDescriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.computeMethodDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.computeMethod3DDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.computeMethodDescriptionDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.unitOfMeasureDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.blockDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.layerDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.classDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.treeViewFullPathDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.placeableDataGridViewCheckBoxColumn = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.itemXmlDataBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.toolStripBottom = new System.Windows.Forms.ToolStrip();
            this.toolStripButtonDrawLine = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawPolyline = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawPolygon = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawRectangle = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawArc = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawCircle = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawEllipse = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawEllipseArc = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawOffset = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawMLine = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonDrawSpline = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonInsertBlock = new System.Windows.Forms.ToolStripButton();
            this.toolStripMiddle = new System.Windows.Forms.ToolStrip();
            this.toolStripTextBoxFilter = new System.Windows.Forms.ToolStripTextBox();
            this.toolStripTextBoxPayItemSearch = new System.Windows.Forms.ToolStripTextBox();
            this.toolStripButtonClearFilters = new System.Windows.Forms.ToolStripButton();
            this.toolStripLabel1 = new System.Windows.Forms.ToolStripLabel();
            this.toolStripComboBoxAlignments = new System.Windows.Forms.ToolStripComboBox();
            this.toolStripContainer1 = new System.Windows.Forms.ToolStripContainer();
            this.contextMenuStripPayItems = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.placePolylineToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.placeBlockToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.placeBlockGroupToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.placePavementMarkingToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.assignPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.replacePayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.addToFavoritesListToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openFileDialogFavorites = new System.Windows.Forms.OpenFileDialog();
            this.saveFileDialogFavorites = new System.Windows.Forms.SaveFileDialog();
            this.highlightObjectsWithOldPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.highlightObjectsWithNewPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.toolStripTop.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewItems)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.itemXmlDataBindingSource)).BeginInit();
            this.toolStripBottom.SuspendLayout();
            this.toolStripMiddle.SuspendLayout();
            this.toolStripContainer1.SuspendLayout();
            this.contextMenuStripPayItems.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.treeViewCategories);
            this.splitContainer1.Panel1.Controls.Add(this.toolStripTop);
            this.splitContainer1.Panel1MinSize = 160;
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.dataGridViewItems);
            this.splitContainer1.Panel2.Controls.Add(this.toolStripBottom);
            this.splitContainer1.Panel2.Controls.Add(this.toolStripMiddle);
            this.splitContainer1.Panel2MinSize = 240;
            this.splitContainer1.Size = new System.Drawing.Size(530, 550);
            this.splitContainer1.SplitterDistance = 200;
            this.splitContainer1.TabIndex = 0;
            // 
            // treeViewCategories
            // 
            this.treeViewCategories.Dock = System.Windows.Forms.DockStyle.Fill;
            this.treeViewCategories.Location = new System.Drawing.Point(0, 25);
            this.treeViewCategories.Name = "treeViewCategories";
            this.treeViewCategories.Size = new System.Drawing.Size(530, 175);
            this.treeViewCategories.TabIndex = 1;
            this.treeViewCategories.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeViewCategories_AfterSelect);
            // 
            // toolStripTop
            // 
            this.toolStripTop.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripDropDownButtonFile,
            this.toolStripButtonAssignPayitems,
            this.toolStripButtonReplacePayitems,
            this.toolStripButtonFillRegion,
            this.toolStripButtonRemovePayitems,
            this.toolStripButtonEditPayitems,
            this.toolStripButtonMatchProperties,
            this.toolStripDropDownButtonLabelEntity,
            this.toolStripDropDownButtonHighlightOptions});
            this.toolStripTop.Location = new System.Drawing.Point(0, 0);
            this.toolStripTop.Name = "toolStripTop";
            this.toolStripTop.Size = new System.Drawing.Size(530, 25);
            this.toolStripTop.TabIndex = 0;
            this.toolStripTop.Text = "toolStrip1";
            // 
            // toolStripDropDownButtonFile
            // 
            this.toolStripDropDownButtonFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.toolStripDropDownButtonFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.openFavoritesToolStripMenuItem,
            this.saveFavoritesToolStripMenuItem});
            this.toolStripDropDownButtonFile.Image = ((System.Drawing.Image)(resources.GetObject("toolStripDropDownButtonFile.Image")));
            this.toolStripDropDownButtonFile.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripDropDownButtonFile.Name = "toolStripDropDownButtonFile";
            this.toolStripDropDownButtonFile.Size = new System.Drawing.Size(38, 22);
            this.toolStripDropDownButtonFile.Text = "File";
            // 
            // openFavoritesToolStripMenuItem
            // 
            this.openFavoritesToolStripMenuItem.Name = "openFavoritesToolStripMenuItem";
            this.openFavoritesToolStripMenuItem.Size = new System.Drawing.Size(153, 22);
            this.openFavoritesToolStripMenuItem.Text = "Open Favorites";
            this.openFavoritesToolStripMenuItem.Click += new System.EventHandler(this.openFavoritesToolStripMenuItem_Click);
            // 
            // saveFavoritesToolStripMenuItem
            // 
            this.saveFavoritesToolStripMenuItem.Name = "saveFavoritesToolStripMenuItem";
            this.saveFavoritesToolStripMenuItem.Size = new System.Drawing.Size(153, 22);
            this.saveFavoritesToolStripMenuItem.Text = "Save Favorites";
            this.saveFavoritesToolStripMenuItem.Click += new System.EventHandler(this.saveFavoritesToolStripMenuItem_Click);
            // 
            // toolStripButtonAssignPayitems
            // 
            this.toolStripButtonAssignPayitems.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonAssignPayitems.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonAssignPayitems.Image")));
            this.toolStripButtonAssignPayitems.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonAssignPayitems.Name = "toolStripButtonAssignPayitems";
            this.toolStripButtonAssignPayitems.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonAssignPayitems.Text = "Assign Pay Item(s)";
            this.toolStripButtonAssignPayitems.ToolTipText = "Assign pay item(s) or design data to selected object(s).";
            this.toolStripButtonAssignPayitems.Click += new System.EventHandler(this.toolStripButtonAssignPayitems_Click);
            // 
            // toolStripButtonReplacePayitems
            // 
            this.toolStripButtonReplacePayitems.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonReplacePayitems.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonReplacePayitems.Image")));
            this.toolStripButtonReplacePayitems.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonReplacePayitems.Name = "toolStripButtonReplacePayitems";
            this.toolStripButtonReplacePayitems.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonReplacePayitems.Text = "Replace Pay Item(s)";
            this.toolStripButtonReplacePayitems.ToolTipText = "Replace pay item(s) or design data for selected object(s).";
            this.toolStripButtonReplacePayitems.Click += new System.EventHandler(this.toolStripButtonReplacePayitems_Click);
            // 
            // toolStripButtonFillRegion
            // 
            this.toolStripButtonFillRegion.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonFillRegion.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonFillRegion.Image")));
            this.toolStripButtonFillRegion.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonFillRegion.Name = "toolStripButtonFillRegion";
            this.toolStripButtonFillRegion.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonFillRegion.Text = "Fill Region";
            this.toolStripButtonFillRegion.ToolTipText = "Fill closed region with hatch and attach selected pay item(s) or design data.";
            this.toolStripButtonFillRegion.Click += new System.EventHandler(this.toolStripButtonFillRegion_Click);
            // 
            // toolStripButtonRemovePayitems
            // 
            this.toolStripButtonRemovePayitems.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonRemovePayitems.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonRemovePayitems.Image")));
            this.toolStripButtonRemovePayitems.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonRemovePayitems.Name = "toolStripButtonRemovePayitems";
            this.toolStripButtonRemovePayitems.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonRemovePayitems.Text = "Remove Pay Item(s)";
            this.toolStripButtonRemovePayitems.ToolTipText = "Remove all pay item(s) and design data form selected object(s).";
            this.toolStripButtonRemovePayitems.Click += new System.EventHandler(this.toolStripButtonRemovePayitems_Click);
            // 
            // toolStripButtonEditPayitems
            // 
            this.toolStripButtonEditPayitems.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonEditPayitems.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonEditPayitems.Image")));
            this.toolStripButtonEditPayitems.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonEditPayitems.Name = "toolStripButtonEditPayitems";
            this.toolStripButtonEditPayitems.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonEditPayitems.Text = "Edit Pay Items";
            this.toolStripButtonEditPayitems.ToolTipText = "Edit pay item(s) or design data on selected object.";
            this.toolStripButtonEditPayitems.Click += new System.EventHandler(this.toolStripButtonEditPayitems_Click);
            // 
            // toolStripButtonMatchProperties
            // 
            this.toolStripButtonMatchProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonMatchProperties.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonMatchProperties.Image")));
            this.toolStripButtonMatchProperties.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonMatchProperties.Name = "toolStripButtonMatchProperties";
            this.toolStripButtonMatchProperties.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonMatchProperties.Text = "Match Properties";
            this.toolStripButtonMatchProperties.Click += new System.EventHandler(this.toolStripButtonMatchProperties_Click);
            // 
            // toolStripDropDownButtonLabelEntity
            // 
            this.toolStripDropDownButtonLabelEntity.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripDropDownButtonLabelEntity.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.iDAreaToolStripMenuItem,
            this.deleteHatchAreaLabelToolStripMenuItem,
            this.findAreaByIDToolStripMenuItem});
            this.toolStripDropDownButtonLabelEntity.Image = ((System.Drawing.Image)(resources.GetObject("toolStripDropDownButtonLabelEntity.Image")));
            this.toolStripDropDownButtonLabelEntity.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripDropDownButtonLabelEntity.Name = "toolStripDropDownButtonLabelEntity";
            this.toolStripDropDownButtonLabelEntity.Size = new System.Drawing.Size(29, 22);
            this.toolStripDropDownButtonLabelEntity.Text = "Hatch Area Labels";
            this.toolStripDropDownButtonLabelEntity.ToolTipText = "Hatch Area Labels";
            // 
            // iDAreaToolStripMenuItem
            // 
            this.iDAreaToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("iDAreaToolStripMenuItem.Image")));
            this.iDAreaToolStripMenuItem.Name = "iDAreaToolStripMenuItem";
            this.iDAreaToolStripMenuItem.Size = new System.Drawing.Size(202, 22);
            this.iDAreaToolStripMenuItem.Text = "ID Area";
            this.iDAreaToolStripMenuItem.Click += new System.EventHandler(this.iDAreaToolStripMenuItem_Click);
            // 
            // deleteHatchAreaLabelToolStripMenuItem
            // 
            this.deleteHatchAreaLabelToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("deleteHatchAreaLabelToolStripMenuItem.Image")));
            this.deleteHatchAreaLabelToolStripMenuItem.Name = "deleteHatchAreaLabelToolStripMenuItem";
            this.deleteHatchAreaLabelToolStripMenuItem.Size = new System.Drawing.Size(202, 22);
            this.deleteHatchAreaLabelToolStripMenuItem.Text = "Delete Hatch Area/Label";
            this.deleteHatchAreaLabelToolStripMenuItem.Click += new System.EventHandler(this.deleteHatchAreaLabelToolStripMenuItem_Click);
            // 
            // findAreaByIDToolStripMenuItem
            // 
            this.findAreaByIDToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("findAreaByIDToolStripMenuItem.Image")));
            this.findAreaByIDToolStripMenuItem.Name = "findAreaByIDToolStripMenuItem";
            this.findAreaByIDToolStripMenuItem.Size = new System.Drawing.Size(202, 22);
            this.findAreaByIDToolStripMenuItem.Text = "Find Area by ID";
            this.findAreaByIDToolStripMenuItem.Click += new System.EventHandler(this.findAreaByIDToolStripMenuItem_Click);
            // 
            // toolStripDropDownButtonHighlightOptions
            // 
            this.toolStripDropDownButtonHighlightOptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripDropDownButtonHighlightOptions.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.highlightObjectsWithPayItemsToolStripMenuItem,
            this.highlightObjectsWithOldPayItemsToolStripMenuItem,
            this.highlightObjectsWithNewPayItemsToolStripMenuItem,
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem,
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem,
            this.clearHightlightsToolStripMenuItem});
            this.toolStripDropDownButtonHighlightOptions.Image = ((System.Drawing.Image)(resources.GetObject("toolStripDropDownButtonHighlightOptions.Image")));
            this.toolStripDropDownButtonHighlightOptions.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripDropDownButtonHighlightOptions.Name = "toolStripDropDownButtonHighlightOptions";
            this.toolStripDropDownButtonHighlightOptions.Size = new System.Drawing.Size(29, 22);
            this.toolStripDropDownButtonHighlightOptions.Text = "Highlight Options";
            this.toolStripDropDownButtonHighlightOptions.ToolTipText = "Hightlight Options";
            // 
            // highlightObjectsWithPayItemsToolStripMenuItem
            // 
            this.highlightObjectsWithPayItemsToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("highlightObjectsWithPayItemsToolStripMenuItem.Image")));
            this.highlightObjectsWithPayItemsToolStripMenuItem.Name = "highlightObjectsWithPayItemsToolStripMenuItem";
            this.highlightObjectsWithPayItemsToolStripMenuItem.Size = new System.Drawing.Size(293, 22);
            this.highlightObjectsWithPayItemsToolStripMenuItem.Text = "Highlight Objects with Pay Items";
            this.highlightObjectsWithPayItemsToolStripMenuItem.ToolTipText = "Highlight Objects with Pay Items";
            this.highlightObjectsWithPayItemsToolStripMenuItem.Click += new System.EventHandler(this.highlightObjectsWithPayItemsToolStripMenuItem_Click);
            // 
            // hightlightObjectsWithoutPayItemsToolStripMenuItem
            // 
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("hightlightObjectsWithoutPayItemsToolStripMenuItem.Image")));
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem.Name = "hightlightObjectsWithoutPayItemsToolStripMenuItem";
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem.Size = new System.Drawing.Size(293, 22);
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem.Text = "Hightlight Objects without Pay Items";
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem.ToolTipText = "Hightlight Objects without Pay Items";
            this.hightlightObjectsWithoutPayItemsToolStripMenuItem.Click += new System.EventHandler(this.hightlightObjectsWithoutPayItemsToolStripMenuItem_Click);
            // 
            // highlightObjectsWithSelectedPayItemsToolStripMenuItem
            // 
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("highlightObjectsWithSelectedPayItemsToolStripMenuItem.Image")));
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem.Name = "highlightObjectsWithSelectedPayItemsToolStripMenuItem";
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem.Size = new System.Drawing.Size(293, 22);
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem.Text = "Highlight Objects with selected Pay Items";
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem.ToolTipText = "Highlight Objects with selected Pay Items";
            this.highlightObjectsWithSelectedPayItemsToolStripMenuItem.Click += new System.EventHandler(this.highlightObjectsWithSelectedPayItemsToolStripMenuItem_Click);
            // 
            // clearHightlightsToolStripMenuItem
            // 
            this.clearHightlightsToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("clearHightlightsToolStripMenuItem.Image")));
            this.clearHightlightsToolStripMenuItem.Name = "clearHightlightsToolStripMenuItem";
            this.clearHightlightsToolStripMenuItem.Size = new System.Drawing.Size(293, 22);
            this.clearHightlightsToolStripMenuItem.Text = "Clear Hightlights";
            this.clearHightlightsToolStripMenuItem.ToolTipText = "Clear Hightlights";
            this.clearHightlightsToolStripMenuItem.Click += new System.EventHandler(this.clearHightlightsToolStripMenuItem_Click);
            // 
            // dataGridViewItems
            // 
            this.dataGridViewItems.AllowUserToAddRows = false;
            this.dataGridViewItems.AllowUserToDeleteRows = false;
            this.dataGridViewItems.AutoGenerateColumns = false;
            this.dataGridViewItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridViewItems.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.itemNameDataGridViewTextBoxColumn,
            this.itemDescriptionDataGridViewTextBoxColumn,
            this.payItemIdDataGridViewTextBoxColumn,
            this.payItemDescriptionDataGridViewTextBoxColumn,
            this.computeMethodDataGridViewTextBoxColumn,
            this.computeMethod3DDataGridViewTextBoxColumn,
            this.computeMethodDescriptionDataGridViewTextBoxColumn,
            this.unitOfMeasureDataGridViewTextBoxColumn,
            this.blockDataGridViewTextBoxColumn,
            this.layerDataGridViewTextBoxColumn,
            this.classDataGridViewTextBoxColumn,
            this.treeViewFullPathDataGridViewTextBoxColumn,
            this.placeableDataGridViewCheckBoxColumn});
            this.dataGridViewItems.DataSource = this.itemXmlDataBindingSource;
            this.dataGridViewItems.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dataGridViewItems.Location = new System.Drawing.Point(0, 25);
            this.dataGridViewItems.Name = "dataGridViewItems";
            this.dataGridViewItems.ReadOnly = true;
            this.dataGridViewItems.RowHeadersVisible = false;
            this.dataGridViewItems.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridViewItems.Size = new System.Drawing.Size(530, 296);
            this.dataGridViewItems.TabIndex = 3;
            this.dataGridViewItems.SelectionChanged += new System.EventHandler(this.dataGridViewItems_SelectionChanged);
            this.dataGridViewItems.Click += new System.EventHandler(this.dataGridViewItems_Click);
            this.dataGridViewItems.MouseClick += new System.Windows.Forms.MouseEventHandler(this.dataGridViewItems_MouseClick);
            this.dataGridViewItems.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.dataGridViewItems_MouseDoubleClick);
            // 
            // itemNameDataGridViewTextBoxColumn
            // 
            this.itemNameDataGridViewTextBoxColumn.DataPropertyName = "ItemName";
            this.itemNameDataGridViewTextBoxColumn.HeaderText = "Item";
            this.itemNameDataGridViewTextBoxColumn.Name = "itemNameDataGridViewTextBoxColumn";
            this.itemNameDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // itemDescriptionDataGridViewTextBoxColumn
            // 
            this.itemDescriptionDataGridViewTextBoxColumn.DataPropertyName = "ItemDescription";
            this.itemDescriptionDataGridViewTextBoxColumn.HeaderText = "Item Description";
            this.itemDescriptionDataGridViewTextBoxColumn.Name = "itemDescriptionDataGridViewTextBoxColumn";
            this.itemDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.itemDescriptionDataGridViewTextBoxColumn.Width = 200;
            // 
            // payItemIdDataGridViewTextBoxColumn
            // 
            this.payItemIdDataGridViewTextBoxColumn.DataPropertyName = "PayItemId";
            this.payItemIdDataGridViewTextBoxColumn.HeaderText = "Pay Item";
            this.payItemIdDataGridViewTextBoxColumn.Name = "payItemIdDataGridViewTextBoxColumn";
            this.payItemIdDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // payItemDescriptionDataGridViewTextBoxColumn
            // 
            this.payItemDescriptionDataGridViewTextBoxColumn.DataPropertyName = "PayItemDescription";
            this.payItemDescriptionDataGridViewTextBoxColumn.HeaderText = "Pay Item Description";
            this.payItemDescriptionDataGridViewTextBoxColumn.Name = "payItemDescriptionDataGridViewTextBoxColumn";
            this.payItemDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.payItemDescriptionDataGridViewTextBoxColumn.Width = 200;
            // 
            // computeMethodDataGridViewTextBoxColumn
            // 
            this.computeMethodDataGridViewTextBoxColumn.DataPropertyName = "ComputeMethod";
            this.computeMethodDataGridViewTextBoxColumn.HeaderText = "Compute Method";
            this.computeMethodDataGridViewTextBoxColumn.Name = "computeMethodDataGridViewTextBoxColumn";
            this.computeMethodDataGridViewTextBoxColumn.ReadOnly = true;
            this.computeMethodDataGridViewTextBoxColumn.Width = 200;
            // 
            // computeMethod3DDataGridViewTextBoxColumn
            // 
            this.computeMethod3DDataGridViewTextBoxColumn.DataPropertyName = "ComputeMethod3D";
            this.computeMethod3DDataGridViewTextBoxColumn.HeaderText = "Compute Method 3D";
            this.computeMethod3DDataGridViewTextBoxColumn.Name = "computeMethod3DDataGridViewTextBoxColumn";
            this.computeMethod3DDataGridViewTextBoxColumn.ReadOnly = true;
            this.computeMethod3DDataGridViewTextBoxColumn.Visible = false;
            // 
            // computeMethodDescriptionDataGridViewTextBoxColumn
            // 
            this.computeMethodDescriptionDataGridViewTextBoxColumn.DataPropertyName = "ComputeMethodDescription";
            this.computeMethodDescriptionDataGridViewTextBoxColumn.HeaderText = "Compute Method Description";
            this.computeMethodDescriptionDataGridViewTextBoxColumn.Name = "computeMethodDescriptionDataGridViewTextBoxColumn";
            this.computeMethodDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.computeMethodDescriptionDataGridViewTextBoxColumn.Width = 200;
            // 
            // unitOfMeasureDataGridViewTextBoxColumn
            // 
            this.unitOfMeasureDataGridViewTextBoxColumn.DataPropertyName = "UnitOfMeasure";
            this.unitOfMeasureDataGridViewTextBoxColumn.HeaderText = "Units";
            this.unitOfMeasureDataGridViewTextBoxColumn.Name = "unitOfMeasureDataGridViewTextBoxColumn";
            this.unitOfMeasureDataGridViewTextBoxColumn.ReadOnly = true;
            this.unitOfMeasureDataGridViewTextBoxColumn.Width = 40;
            // 
            // blockDataGridViewTextBoxColumn
            // 
            this.blockDataGridViewTextBoxColumn.DataPropertyName = "Block";
            this.blockDataGridViewTextBoxColumn.HeaderText = "Block";
            this.blockDataGridViewTextBoxColumn.Name = "blockDataGridViewTextBoxColumn";
            this.blockDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // layerDataGridViewTextBoxColumn
            // 
            this.layerDataGridViewTextBoxColumn.DataPropertyName = "Layer";
            this.layerDataGridViewTextBoxColumn.HeaderText = "Layer";
            this.layerDataGridViewTextBoxColumn.Name = "layerDataGridViewTextBoxColumn";
            this.layerDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // classDataGridViewTextBoxColumn
            // 
            this.classDataGridViewTextBoxColumn.DataPropertyName = "Class";
            this.classDataGridViewTextBoxColumn.HeaderText = "Class";
            this.classDataGridViewTextBoxColumn.Name = "classDataGridViewTextBoxColumn";
            this.classDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // treeViewFullPathDataGridViewTextBoxColumn
            // 
            this.treeViewFullPathDataGridViewTextBoxColumn.DataPropertyName = "TreeViewFullPath";
            this.treeViewFullPathDataGridViewTextBoxColumn.HeaderText = "TreeViewFullPath";
            this.treeViewFullPathDataGridViewTextBoxColumn.Name = "treeViewFullPathDataGridViewTextBoxColumn";
            this.treeViewFullPathDataGridViewTextBoxColumn.ReadOnly = true;
            this.treeViewFullPathDataGridViewTextBoxColumn.Visible = false;
            // 
            // placeableDataGridViewCheckBoxColumn
            // 
            this.placeableDataGridViewCheckBoxColumn.DataPropertyName = "Placeable";
            this.placeableDataGridViewCheckBoxColumn.HeaderText = "Placeable";
            this.placeableDataGridViewCheckBoxColumn.Name = "placeableDataGridViewCheckBoxColumn";
            this.placeableDataGridViewCheckBoxColumn.ReadOnly = true;
            this.placeableDataGridViewCheckBoxColumn.Visible = false;
            // 
            // itemXmlDataBindingSource
            // 
            this.itemXmlDataBindingSource.DataSource = typeof(PELTELIN.CADD.Common.Xml.Data.ItemXmlData);
            // 
            // toolStripBottom
            // 
            this.toolStripBottom.AllowItemReorder = true;
            this.toolStripBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.toolStripBottom.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripButtonDrawLine,
            this.toolStripButtonDrawPolyline,
            this.toolStripButtonDrawPolygon,
            this.toolStripButtonDrawRectangle,
            this.toolStripButtonDrawArc,
            this.toolStripButtonDrawCircle,
            this.toolStripButtonDrawEllipse,
            this.toolStripButtonDrawEllipseArc,
            this.toolStripButtonDrawOffset,
            this.toolStripButtonDrawMLine,
            this.toolStripButtonDrawSpline,
            this.toolStripButtonInsertBlock});
            this.toolStripBottom.Location = new System.Drawing.Point(0, 321);
            this.toolStripBottom.Name = "toolStripBottom";
            this.toolStripBottom.Size = new System.Drawing.Size(530, 25);
            this.toolStripBottom.TabIndex = 2;
            this.toolStripBottom.Text = "toolStrip3";
            // 
            // toolStripButtonDrawLine
            // 
            this.toolStripButtonDrawLine.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawLine.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawLine.Image")));
            this.toolStripButtonDrawLine.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawLine.Name = "toolStripButtonDrawLine";
            this.toolStripButtonDrawLine.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawLine.Text = "Line";
            this.toolStripButtonDrawLine.ToolTipText = "Line - Creates straight line segments with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawLine.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawPolyline
            // 
            this.toolStripButtonDrawPolyline.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawPolyline.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawPolyline.Image")));
            this.toolStripButtonDrawPolyline.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawPolyline.Name = "toolStripButtonDrawPolyline";
            this.toolStripButtonDrawPolyline.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawPolyline.Text = "Polyline";
            this.toolStripButtonDrawPolyline.ToolTipText = "Polyline - Creates a 2D polyline with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawPolyline.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawPolygon
            // 
            this.toolStripButtonDrawPolygon.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawPolygon.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawPolygon.Image")));
            this.toolStripButtonDrawPolygon.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawPolygon.Name = "toolStripButtonDrawPolygon";
            this.toolStripButtonDrawPolygon.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawPolygon.Text = "Polygon";
            this.toolStripButtonDrawPolygon.ToolTipText = "Polygon - Creates an equilateral closed polyline with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawPolygon.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawRectangle
            // 
            this.toolStripButtonDrawRectangle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawRectangle.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawRectangle.Image")));
            this.toolStripButtonDrawRectangle.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawRectangle.Name = "toolStripButtonDrawRectangle";
            this.toolStripButtonDrawRectangle.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawRectangle.Text = "Rectangle";
            this.toolStripButtonDrawRectangle.ToolTipText = "Rectangle - Creates a rectangular polyline with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawRectangle.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawArc
            // 
            this.toolStripButtonDrawArc.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawArc.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawArc.Image")));
            this.toolStripButtonDrawArc.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawArc.Name = "toolStripButtonDrawArc";
            this.toolStripButtonDrawArc.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawArc.Text = "Arc";
            this.toolStripButtonDrawArc.ToolTipText = "Arc - Creates an arc using three points with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawArc.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawCircle
            // 
            this.toolStripButtonDrawCircle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawCircle.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawCircle.Image")));
            this.toolStripButtonDrawCircle.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawCircle.Name = "toolStripButtonDrawCircle";
            this.toolStripButtonDrawCircle.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawCircle.Text = "Circle";
            this.toolStripButtonDrawCircle.ToolTipText = "Circle - Creates a circle using a center point and a radius with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawCircle.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawEllipse
            // 
            this.toolStripButtonDrawEllipse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawEllipse.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawEllipse.Image")));
            this.toolStripButtonDrawEllipse.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawEllipse.Name = "toolStripButtonDrawEllipse";
            this.toolStripButtonDrawEllipse.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawEllipse.Text = "Ellipse";
            this.toolStripButtonDrawEllipse.ToolTipText = "Ellipse - Creates an ellipse or an elliptical arc with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawEllipse.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawEllipseArc
            // 
            this.toolStripButtonDrawEllipseArc.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawEllipseArc.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawEllipseArc.Image")));
            this.toolStripButtonDrawEllipseArc.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawEllipseArc.Name = "toolStripButtonDrawEllipseArc";
            this.toolStripButtonDrawEllipseArc.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawEllipseArc.Text = "Ellipse Arc";
            this.toolStripButtonDrawEllipseArc.ToolTipText = "Ellipse Arc - Creates an elliptical arc with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawEllipseArc.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawOffset
            // 
            this.toolStripButtonDrawOffset.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawOffset.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawOffset.Image")));
            this.toolStripButtonDrawOffset.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawOffset.Name = "toolStripButtonDrawOffset";
            this.toolStripButtonDrawOffset.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawOffset.Text = "Offset";
            this.toolStripButtonDrawOffset.ToolTipText = "Offset - Copies object(s), replaces symbology with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawOffset.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawMLine
            // 
            this.toolStripButtonDrawMLine.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawMLine.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawMLine.Image")));
            this.toolStripButtonDrawMLine.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawMLine.Name = "toolStripButtonDrawMLine";
            this.toolStripButtonDrawMLine.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawMLine.Text = "MLine";
            this.toolStripButtonDrawMLine.ToolTipText = "MLine - Creates multi-line segments with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawMLine.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonDrawSpline
            // 
            this.toolStripButtonDrawSpline.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonDrawSpline.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonDrawSpline.Image")));
            this.toolStripButtonDrawSpline.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonDrawSpline.Name = "toolStripButtonDrawSpline";
            this.toolStripButtonDrawSpline.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonDrawSpline.Text = "Spline";
            this.toolStripButtonDrawSpline.ToolTipText = "Spline - Creates a smooth curve that passes through or near specified points with selected pay item(s) symbology and data.";
            this.toolStripButtonDrawSpline.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripButtonInsertBlock
            // 
            this.toolStripButtonInsertBlock.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonInsertBlock.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonInsertBlock.Image")));
            this.toolStripButtonInsertBlock.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonInsertBlock.Name = "toolStripButtonInsertBlock";
            this.toolStripButtonInsertBlock.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonInsertBlock.Text = "Insert Block";
            this.toolStripButtonInsertBlock.ToolTipText = "Insert Block - Inserts a block into the current drawing with selected pay item(s) symbology and data.";
            this.toolStripButtonInsertBlock.Click += new System.EventHandler(this.toolStripButtonDraw_Click);
            // 
            // toolStripMiddle
            // 
            this.toolStripMiddle.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripTextBoxFilter,
            this.toolStripTextBoxPayItemSearch,
            this.toolStripButtonClearFilters,
            this.toolStripLabel1,
            this.toolStripComboBoxAlignments});
            this.toolStripMiddle.Location = new System.Drawing.Point(0, 0);
            this.toolStripMiddle.Name = "toolStripMiddle";
            this.toolStripMiddle.Size = new System.Drawing.Size(530, 25);
            this.toolStripMiddle.TabIndex = 0;
            this.toolStripMiddle.Text = "toolStrip2";
            // 
            // toolStripTextBoxFilter
            // 
            this.toolStripTextBoxFilter.Name = "toolStripTextBoxFilter";
            this.toolStripTextBoxFilter.Size = new System.Drawing.Size(100, 25);
            this.toolStripTextBoxFilter.Text = "Text Filter";
            this.toolStripTextBoxFilter.Leave += new System.EventHandler(this.toolStripTextBoxFilter_Leave);
            this.toolStripTextBoxFilter.MouseDown += new System.Windows.Forms.MouseEventHandler(this.toolStripTextBoxFilter_MouseDown);
            this.toolStripTextBoxFilter.TextChanged += new System.EventHandler(this.toolStripTextBoxFilter_TextChanged);
            // 
            // toolStripTextBoxPayItemSearch
            // 
            this.toolStripTextBoxPayItemSearch.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend;
            this.toolStripTextBoxPayItemSearch.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource;
            this.toolStripTextBoxPayItemSearch.AutoSize = false;
            this.toolStripTextBoxPayItemSearch.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.toolStripTextBoxPayItemSearch.Name = "toolStripTextBoxPayItemSearch";
            this.toolStripTextBoxPayItemSearch.Size = new System.Drawing.Size(100, 23);
            this.toolStripTextBoxPayItemSearch.Text = "Pay Item Search";
            this.toolStripTextBoxPayItemSearch.Leave += new System.EventHandler(this.toolStripTextBoxPayItemSearch_Leave);
            this.toolStripTextBoxPayItemSearch.MouseDown += new System.Windows.Forms.MouseEventHandler(this.toolStripTextBoxPayItemSearch_MouseDown);
            this.toolStripTextBoxPayItemSearch.TextChanged += new System.EventHandler(this.toolStripTextBoxPayItemSearch_TextChanged);
            // 
            // toolStripButtonClearFilters
            // 
            this.toolStripButtonClearFilters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonClearFilters.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonClearFilters.Image")));
            this.toolStripButtonClearFilters.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonClearFilters.Name = "toolStripButtonClearFilters";
            this.toolStripButtonClearFilters.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonClearFilters.Text = "toolStripButton2";
            this.toolStripButtonClearFilters.ToolTipText = "Clear Filters";
            this.toolStripButtonClearFilters.Click += new System.EventHandler(this.toolStripButtonClearFilters_Click);
            // 
            // toolStripLabel1
            // 
            this.toolStripLabel1.Name = "toolStripLabel1";
            this.toolStripLabel1.Size = new System.Drawing.Size(66, 22);
            this.toolStripLabel1.Text = "Alignment:";
            // 
            // toolStripComboBoxAlignments
            // 
            this.toolStripComboBoxAlignments.Name = "toolStripComboBoxAlignments";
            this.toolStripComboBoxAlignments.Size = new System.Drawing.Size(121, 25);
            // 
            // toolStripContainer1
            // 
            // 
            // toolStripContainer1.ContentPanel
            // 
            this.toolStripContainer1.ContentPanel.Size = new System.Drawing.Size(530, 525);
            this.toolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.toolStripContainer1.Location = new System.Drawing.Point(0, 0);
            this.toolStripContainer1.Name = "toolStripContainer1";
            this.toolStripContainer1.Size = new System.Drawing.Size(530, 550);
            this.toolStripContainer1.TabIndex = 2;
            this.toolStripContainer1.Text = "toolStripContainer1";
            // 
            // contextMenuStripPayItems
            // 
            this.contextMenuStripPayItems.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.placePolylineToolStripMenuItem,
            this.toolStripSeparator1,
            this.placeBlockToolStripMenuItem,
            this.placeBlockGroupToolStripMenuItem,
            this.placePavementMarkingToolStripMenuItem,
            this.toolStripSeparator2,
            this.assignPayItemsToolStripMenuItem,
            this.replacePayItemsToolStripMenuItem,
            this.toolStripSeparator3,
            this.addToFavoritesListToolStripMenuItem});
            this.contextMenuStripPayItems.Name = "contextMenuStripPayItems";
            this.contextMenuStripPayItems.Size = new System.Drawing.Size(206, 176);
            // 
            // placePolylineToolStripMenuItem
            // 
            this.placePolylineToolStripMenuItem.Name = "placePolylineToolStripMenuItem";
            this.placePolylineToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.placePolylineToolStripMenuItem.Text = "Place Polyline";
            this.placePolylineToolStripMenuItem.Click += new System.EventHandler(this.placePolylineToolStripMenuItem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(202, 6);
            // 
            // placeBlockToolStripMenuItem
            // 
            this.placeBlockToolStripMenuItem.Name = "placeBlockToolStripMenuItem";
            this.placeBlockToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.placeBlockToolStripMenuItem.Text = "Place Block";
            this.placeBlockToolStripMenuItem.Click += new System.EventHandler(this.placeBlockToolStripMenuItem_Click);
            // 
            // placeBlockGroupToolStripMenuItem
            // 
            this.placeBlockGroupToolStripMenuItem.Name = "placeBlockGroupToolStripMenuItem";
            this.placeBlockGroupToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.placeBlockGroupToolStripMenuItem.Text = "Place Block Group";
            this.placeBlockGroupToolStripMenuItem.ToolTipText = "Run Place Block Group tool.";
            this.placeBlockGroupToolStripMenuItem.Click += new System.EventHandler(this.placeBlockGroupToolStripMenuItem_Click);
            // 
            // placePavementMarkingToolStripMenuItem
            // 
            this.placePavementMarkingToolStripMenuItem.Name = "placePavementMarkingToolStripMenuItem";
            this.placePavementMarkingToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.placePavementMarkingToolStripMenuItem.Text = "Place Pavement Marking";
            this.placePavementMarkingToolStripMenuItem.ToolTipText = "Run Place Pavement Marking tool.";
            this.placePavementMarkingToolStripMenuItem.Click += new System.EventHandler(this.placePavementMarkingToolStripMenuItem_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(202, 6);
            // 
            // assignPayItemsToolStripMenuItem
            // 
            this.assignPayItemsToolStripMenuItem.Name = "assignPayItemsToolStripMenuItem";
            this.assignPayItemsToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.assignPayItemsToolStripMenuItem.Text = "Assign Pay Item(s)";
            this.assignPayItemsToolStripMenuItem.Click += new System.EventHandler(this.assignPayItemsToolStripMenuItem_Click);
            // 
            // replacePayItemsToolStripMenuItem
            // 
            this.replacePayItemsToolStripMenuItem.Name = "replacePayItemsToolStripMenuItem";
            this.replacePayItemsToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.replacePayItemsToolStripMenuItem.Text = "Replace Pay Item(s)";
            this.replacePayItemsToolStripMenuItem.Click += new System.EventHandler(this.replacePayItemsToolStripMenuItem_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(202, 6);
            // 
            // addToFavoritesListToolStripMenuItem
            // 
            this.addToFavoritesListToolStripMenuItem.Name = "addToFavoritesListToolStripMenuItem";
            this.addToFavoritesListToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.addToFavoritesListToolStripMenuItem.Text = "Add to Favorites List";
            this.addToFavoritesListToolStripMenuItem.Click += new System.EventHandler(this.addToFavoritesListToolStripMenuItem_Click);
            // 
            // openFileDialogFavorites
            // 
            this.openFileDialogFavorites.Filter = "Xml files|*.xml";
            this.openFileDialogFavorites.Title = "Open";
            // 
            // saveFileDialogFavorites
            // 
            this.saveFileDialogFavorites.FileName = "Favorites.xml";
            this.saveFileDialogFavorites.Filter = "Xml files|*.xml";
            this.saveFileDialogFavorites.Title = "Save";
            // 
            // highlightObjectsWithOldPayItemsToolStripMenuItem
            // 
            this.highlightObjectsWithOldPayItemsToolStripMenuItem.Name = "highlightObjectsWithOldPayItemsToolStripMenuItem";
            this.highlightObjectsWithOldPayItemsToolStripMenuItem.Size = new System.Drawing.Size(293, 22);
            this.highlightObjectsWithOldPayItemsToolStripMenuItem.Text = "Highlight Objects with Old Pay Items";
            this.highlightObjectsWithOldPayItemsToolStripMenuItem.Click += new System.EventHandler(this.highlightObjectsWithOldPayItemsToolStripMenuItem_Click);
            // 
            // highlightObjectsWithNewPayItemsToolStripMenuItem
            // 
            this.highlightObjectsWithNewPayItemsToolStripMenuItem.Name = "highlightObjectsWithNewPayItemsToolStripMenuItem";
            this.highlightObjectsWithNewPayItemsToolStripMenuItem.Size = new System.Drawing.Size(293, 22);
            this.highlightObjectsWithNewPayItemsToolStripMenuItem.Text = "Highlight Objects with New Pay Items";
            this.highlightObjectsWithNewPayItemsToolStripMenuItem.Click += new System.EventHandler(this.highlightObjectsWithNewPayItemsToolStripMenuItem_Click);
            // 
            // EntityManagerPalette
            // 
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.toolStripContainer1);
            this.Name = "EntityManagerPalette";
            this.Size = new System.Drawing.Size(530, 550);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.PerformLayout();
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.toolStripTop.ResumeLayout(false);
            this.toolStripTop.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewItems)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.itemXmlDataBindingSource)).EndInit();
            this.toolStripBottom.ResumeLayout(false);
            this.toolStripBottom.PerformLayout();
            this.toolStripMiddle.ResumeLayout(false);
            this.toolStripMiddle.PerformLayout();
            this.toolStripContainer1.ResumeLayout(false);
            this.toolStripContainer1.PerformLayout();
            this.contextMenuStripPayItems.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButtonFile;
        private System.Windows.Forms.TreeView treeViewCategories;
        private System.Windows.Forms.ToolStrip toolStripMiddle;
        private System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButtonFavorites;
        private System.Windows.Forms.ToolStrip toolStripBottom;
        private System.Windows.Forms.ToolStripContainer toolStripContainer1;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawLine;
        public System.Windows.Forms.DataGridView dataGridViewItems;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawPolyline;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawPolygon;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawRectangle;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawArc;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawCircle;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawEllipse;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawEllipseArc;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawOffset;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawMLine;
        private System.Windows.Forms.ToolStripButton toolStripButtonDrawSpline;
        private System.Windows.Forms.ToolStripButton toolStripButtonInsertBlock;
        private System.Windows.Forms.ToolStrip toolStripTop;
        private System.Windows.Forms.ToolStripButton toolStripButtonAssignPayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonReplacePayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonFillRegion;
        private System.Windows.Forms.ToolStripButton toolStripButtonRemovePayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonEditPayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonMatchProperties;
        private System.Windows.Forms.ContextMenuStrip contextMenuStripPayItems;
        private System.Windows.Forms.ToolStripMenuItem addToFavoritesListToolStripMenuItem;
        private System.Windows.Forms.ToolStripTextBox toolStripTextBoxFilter;
        private System.Windows.Forms.ToolStripTextBox toolStripTextBoxPayItemSearch;
        private System.Windows.Forms.ToolStripLabel toolStripLabel1;
        private System.Windows.Forms.ToolStripMenuItem openFavoritesToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveFavoritesToolStripMenuItem;
        private System.Windows.Forms.OpenFileDialog openFileDialogFavorites;
        private System.Windows.Forms.SaveFileDialog saveFileDialogFavorites;
        private System.Windows.Forms.ToolStripMenuItem assignPayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem replacePayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem placeBlockGroupToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem placePavementMarkingToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButtonLabelEntity;
        private System.Windows.Forms.ToolStripMenuItem iDAreaToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem deleteHatchAreaLabelToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem findAreaByIDToolStripMenuItem;
        private System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButtonHighlightOptions;
        private System.Windows.Forms.ToolStripMenuItem highlightObjectsWithPayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem hightlightObjectsWithoutPayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem highlightObjectsWithSelectedPayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem clearHightlightsToolStripMenuItem;
        private System.Windows.Forms.BindingSource itemXmlDataBindingSource;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemNameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemDescriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn payItemIdDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn payItemDescriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethodDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethod3DDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethodDescriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn unitOfMeasureDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn blockDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn layerDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn classDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn treeViewFullPathDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn placeableDataGridViewCheckBoxColumn;
        private System.Windows.Forms.ToolStripButton toolStripButtonClearFilters;
        private System.Windows.Forms.ToolStripMenuItem placePolylineToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem placeBlockToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private System.Windows.Forms.ToolStripMenuItem highlightObjectsWithOldPayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem highlightObjectsWithNewPayItemsToolStripMenuItem;
        internal System.Windows.Forms.ToolStripComboBox toolStripComboBoxAlignments;
    }
}
