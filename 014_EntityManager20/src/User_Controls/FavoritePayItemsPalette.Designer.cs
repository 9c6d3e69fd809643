namespace EntityManager20.User_Controls
{
    using System.Collections.Generic;
    using System.IO;

    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Runtime;

    using PELTELIN.CADD.Common;
    using PELTELIN.CADD.Common.Xml.Data;

    public class FavoritePayItemsPalette : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public FavoritePayItemsPalette()
        {
            InitializeComponent();
            this.itemXmlDataBindingSource.DataSource = new List<ItemXmlData>();
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FavoritePayItemsPalette));
            this.buttonClear = new System.Windows.Forms.Button();
            this.dataGridViewFavoritePayItems = new System.Windows.Forms.DataGridView();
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
            this.buttonSelectAll = new System.Windows.Forms.Button();
            this.buttonDeselectAll = new System.Windows.Forms.Button();
            this.buttonInvert = new System.Windows.Forms.Button();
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
            this.openFileDialogFavorites = new System.Windows.Forms.OpenFileDialog();
            this.saveFileDialogFavorites = new System.Windows.Forms.SaveFileDialog();
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.assignPayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.replacePayItemsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.removeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.placeBlockGroupToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.placePavementMarkingToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewFavoritePayItems)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.itemXmlDataBindingSource)).BeginInit();
            this.toolStripTop.SuspendLayout();
            this.contextMenuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonClear
            // 
            this.buttonClear.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonClear.Location = new System.Drawing.Point(322, 524);
            this.buttonClear.Name = "buttonClear";
            this.buttonClear.Size = new System.Drawing.Size(75, 23);
            this.buttonClear.TabIndex = 0;
            this.buttonClear.Text = "Clear";
            this.buttonClear.UseVisualStyleBackColor = true;
            this.buttonClear.Click += new System.EventHandler(this.buttonClear_Click);
            // 
            // dataGridViewFavoritePayItems
            // 
            this.dataGridViewFavoritePayItems.AllowUserToAddRows = false;
            this.dataGridViewFavoritePayItems.AllowUserToDeleteRows = false;
            this.dataGridViewFavoritePayItems.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dataGridViewFavoritePayItems.AutoGenerateColumns = false;
            this.dataGridViewFavoritePayItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridViewFavoritePayItems.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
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
            this.dataGridViewFavoritePayItems.DataSource = this.itemXmlDataBindingSource;
            this.dataGridViewFavoritePayItems.Location = new System.Drawing.Point(3, 28);
            this.dataGridViewFavoritePayItems.Name = "dataGridViewFavoritePayItems";
            this.dataGridViewFavoritePayItems.ReadOnly = true;
            this.dataGridViewFavoritePayItems.RowHeadersVisible = false;
            this.dataGridViewFavoritePayItems.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGridViewFavoritePayItems.Size = new System.Drawing.Size(394, 490);
            this.dataGridViewFavoritePayItems.TabIndex = 1;
            this.dataGridViewFavoritePayItems.MouseClick += new System.Windows.Forms.MouseEventHandler(this.dataGridViewFavoritePayItems_MouseClick);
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
            this.computeMethod3DDataGridViewTextBoxColumn.Width = 200;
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
            // buttonSelectAll
            // 
            this.buttonSelectAll.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.buttonSelectAll.Location = new System.Drawing.Point(3, 524);
            this.buttonSelectAll.Name = "buttonSelectAll";
            this.buttonSelectAll.Size = new System.Drawing.Size(84, 23);
            this.buttonSelectAll.TabIndex = 2;
            this.buttonSelectAll.Text = "Select All";
            this.buttonSelectAll.UseVisualStyleBackColor = true;
            this.buttonSelectAll.Click += new System.EventHandler(this.buttonSelectAll_Click);
            // 
            // buttonDeselectAll
            // 
            this.buttonDeselectAll.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.buttonDeselectAll.Location = new System.Drawing.Point(93, 524);
            this.buttonDeselectAll.Name = "buttonDeselectAll";
            this.buttonDeselectAll.Size = new System.Drawing.Size(84, 23);
            this.buttonDeselectAll.TabIndex = 3;
            this.buttonDeselectAll.Text = "Deselect All";
            this.buttonDeselectAll.UseVisualStyleBackColor = true;
            this.buttonDeselectAll.Click += new System.EventHandler(this.buttonDeselectAll_Click);
            // 
            // buttonInvert
            // 
            this.buttonInvert.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.buttonInvert.Location = new System.Drawing.Point(183, 524);
            this.buttonInvert.Name = "buttonInvert";
            this.buttonInvert.Size = new System.Drawing.Size(84, 23);
            this.buttonInvert.TabIndex = 4;
            this.buttonInvert.Text = "Invert";
            this.buttonInvert.UseVisualStyleBackColor = true;
            this.buttonInvert.Click += new System.EventHandler(this.buttonInvert_Click);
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
            this.toolStripTop.Size = new System.Drawing.Size(400, 25);
            this.toolStripTop.TabIndex = 5;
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
            // openFileDialogFavorites
            // 
            this.openFileDialogFavorites.Filter = "Xml files|*.xml";
            this.openFileDialogFavorites.Title = "Open";
            // 
            // saveFileDialogFavorites
            // 
            this.saveFileDialogFavorites.FileName = "Favorites.xml";
            this.saveFileDialogFavorites.Filter = "Xml files|*.xml";
            this.saveFileDialogFavorites.RestoreDirectory = true;
            this.saveFileDialogFavorites.Title = "Save";
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.placeBlockGroupToolStripMenuItem,
            this.placePavementMarkingToolStripMenuItem,
            this.toolStripSeparator2,
            this.assignPayItemsToolStripMenuItem,
            this.replacePayItemsToolStripMenuItem,
            this.toolStripSeparator1,
            this.removeToolStripMenuItem});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(206, 148);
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
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(202, 6);
            // 
            // removeToolStripMenuItem
            // 
            this.removeToolStripMenuItem.Name = "removeToolStripMenuItem";
            this.removeToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.removeToolStripMenuItem.Text = "Remove from Favorites";
            this.removeToolStripMenuItem.Click += new System.EventHandler(this.removeToolStripMenuItem_Click);
            // 
            // placeBlockGroupToolStripMenuItem
            // 
            this.placeBlockGroupToolStripMenuItem.Name = "placeBlockGroupToolStripMenuItem";
            this.placeBlockGroupToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.placeBlockGroupToolStripMenuItem.Text = "Place Block Group";
            this.placeBlockGroupToolStripMenuItem.Click += new System.EventHandler(this.placeBlockGroupToolStripMenuItem_Click);
            // 
            // placePavementMarkingToolStripMenuItem
            // 
            this.placePavementMarkingToolStripMenuItem.Name = "placePavementMarkingToolStripMenuItem";
            this.placePavementMarkingToolStripMenuItem.Size = new System.Drawing.Size(205, 22);
            this.placePavementMarkingToolStripMenuItem.Text = "Place Pavement Marking";
            this.placePavementMarkingToolStripMenuItem.Click += new System.EventHandler(this.placePavementMarkingToolStripMenuItem_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(202, 6);
            // 
            // FavoritePayItemsPalette
            // 
            this.Controls.Add(this.toolStripTop);
            this.Controls.Add(this.buttonInvert);
            this.Controls.Add(this.buttonDeselectAll);
            this.Controls.Add(this.buttonSelectAll);
            this.Controls.Add(this.dataGridViewFavoritePayItems);
            this.Controls.Add(this.buttonClear);
            this.Name = "FavoritePayItemsPalette";
            this.Size = new System.Drawing.Size(400, 550);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridViewFavoritePayItems)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.itemXmlDataBindingSource)).EndInit();
            this.toolStripTop.ResumeLayout(false);
            this.toolStripTop.PerformLayout();
            this.contextMenuStrip1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #region Methods : public

        public static void AddToFavoritesList(List<ItemXmlData> itemXmlDataList)
        {
            List<ItemXmlData> itemXmlDataListTable = (List<ItemXmlData>)EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource;

            foreach (ItemXmlData itemXmlData in itemXmlDataList)
            {
                if (!itemXmlDataListTable.Contains(itemXmlData))
                {
                    if (itemXmlData.Placeable == true)
                    {
                        itemXmlDataListTable.Add(itemXmlData);
                    }
                }
            }
            EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource = null;
            EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource = itemXmlDataListTable;
            EntityManager20.favoritePayItemsPalette.Visible = true;
        }

        public static void RemoveFromFavoritesList(List<ItemXmlData> itemXmlDataList)
        {
            List<ItemXmlData> itemXmlDataListTable = (List<ItemXmlData>)EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource;

            foreach (ItemXmlData itemXmlData in itemXmlDataList)
            {
                if (itemXmlDataListTable.Contains(itemXmlData))
                {
                    itemXmlDataListTable.Remove(itemXmlData);
                }
            }
            EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource = null;
            EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource = itemXmlDataListTable;
            EntityManager20.favoritePayItemsPalette.Visible = true;
        }

        /// <param name="fileName"></param>
        public static void LoadFavorites(string fileName)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;

            EntityManagerItemXmlData entityManagerItemXmlData = EntityManagerItemXmlData.DeserializeEntityManagerItemXmlData(fileName);

            EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource = entityManagerItemXmlData.Categories[0].Items;

            ed.WriteMessage("Favorites Loaded Successfully...\n");
        }

        /// <param name="fileName"></param>
        public static void SaveFavorites(string fileName)
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            Editor ed = doc.Editor;

            List<ItemXmlData> itemXmlDataList = (List<ItemXmlData>)EntityManager20.favoritePayItemsPalette.itemXmlDataBindingSource.DataSource;

            EntityManagerItemXmlData entityManagerItemXmlData = new EntityManagerItemXmlData();
            CategoryXmlData categoryXmlData = new CategoryXmlData();
            categoryXmlData.Category = "Favorites";
            categoryXmlData.Items = itemXmlDataList;
            entityManagerItemXmlData.Categories.Add(categoryXmlData);
            EntityManagerItemXmlData.SerializeEntityManagerItemXmlData(entityManagerItemXmlData, fileName);

            ed.WriteMessage("Favorites Saved Successfully...\n");
        }
        #endregion Methods

        #region Methods : private

        private void buttonSelectAll_Click(object sender, System.EventArgs e)
        {
            foreach (System.Windows.Forms.DataGridViewRow row in this.dataGridViewFavoritePayItems.Rows)
            {
                row.Selected = true;
            }
        }

        private void buttonDeselectAll_Click(object sender, System.EventArgs e)
        {
            foreach (System.Windows.Forms.DataGridViewRow row in this.dataGridViewFavoritePayItems.Rows)
            {
                row.Selected = false;
            }
        }

        private void buttonInvert_Click(object sender, System.EventArgs e)
        {
            foreach (System.Windows.Forms.DataGridViewRow row in this.dataGridViewFavoritePayItems.Rows)
            {
                if (row.Selected)
                {
                    row.Selected = false;
                }
                else
                {
                    row.Selected = true;
                }
            }
        }

        private void buttonClear_Click(object sender, System.EventArgs e)
        {
            this.itemXmlDataBindingSource.DataSource = new List<ItemXmlData>();
        }

        private void openFavoritesToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            System.Windows.Forms.DialogResult dialogResult = this.openFileDialogFavorites.ShowDialog();

            if (dialogResult == System.Windows.Forms.DialogResult.OK)
            {
                LoadFavorites(this.openFileDialogFavorites.FileName);
            }
        }

        private void saveFavoritesToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            System.Windows.Forms.DialogResult dialogResult = this.saveFileDialogFavorites.ShowDialog();

            if (dialogResult == System.Windows.Forms.DialogResult.OK)
            {
                SaveFavorites(this.saveFileDialogFavorites.FileName);
            }
        }

        private void toolStripButtonAssignPayitems_Click(object sender, System.EventArgs e)
        {
            if (EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                acadDoc.SendStringToExecute("AssignPayItemsFromFavorites ", true, false, true);
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("No Pay Item(s) Selected!", "Assign Pay Item(s)", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        private void toolStripButtonReplacePayitems_Click(object sender, System.EventArgs e)
        {
            if (EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                acadDoc.SendStringToExecute("ReplacePayItemsFromFavorites ", true, false, true);
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("No Pay Item(s) Selected!", "Replace Pay Item(s)", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        private void toolStripButtonFillRegion_Click(object sender, System.EventArgs e)
        {
            if (this.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

                acadDoc.SendStringToExecute("FillClosedRegionWithHatchFromFavorites ", true, false, true);
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("No Pay Item(s) Selected!", "Fill Region with Hatch", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        private void toolStripButtonRemovePayitems_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            acadDoc.SendStringToExecute("RemovePayItems ", true, false, true);

        }

        private void toolStripButtonEditPayitems_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            acadDoc.SendStringToExecute("EditItemAttributes ", true, false, true);
        }

        private void toolStripButtonMatchProperties_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            acadDoc.SendStringToExecute("MatchProperties ", true, false, true);
        }

        private void iDAreaToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
        }

        private static string PELTELINAppsFilePath = Path.Combine(PELTELIN2027C3DEnvironment.LocalDirectoryReg, @"Apps\");

        private void deleteHatchAreaLabelToolStripMenuItem_Click(object sender, System.EventArgs e)
        {

        }

        private void findAreaByIDToolStripMenuItem_Click(object sender, System.EventArgs e)
        {

        }

        private void highlightObjectsWithPayItemsToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            acadDoc.SendStringToExecute("HighlightObjectsWithPayItems ", true, false, true);
        }

        private void hightlightObjectsWithoutPayItemsToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            acadDoc.SendStringToExecute("HighlightObjectsWithoutPayItems ", true, false, true);
        }

        private void highlightObjectsWithSelectedPayItemsToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            acadDoc.SendStringToExecute("HighlightObjectsWithSelectedPayItemsFromFavorites ", true, false, true);
        }

        private void clearHightlightsToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;

            acadDoc.SendStringToExecute("ClearHighlights ", true, false, true);
        }

		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void placeBlockGroupToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            string coreDllPath = Path.Combine(PELTELINAppsFilePath, @"PlaceBlockGroup\PlaceBlockGroupCore.dll");
            List<string> blockList = new List<string>();

            if (this.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                foreach (System.Windows.Forms.DataGridViewRow row in this.dataGridViewFavoritePayItems.SelectedRows)
                {
                    ItemXmlData itemXmlData = (ItemXmlData)row.DataBoundItem;

                    blockList.Add(string.Format("{0}; {1}", itemXmlData.PayItemId, itemXmlData.PayItemDescription));
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(
                    "No Pay Items Selected.\n\nPlease select pay item(s) and try again",
                    "Place block Group",
                    System.Windows.Forms.MessageBoxButtons.OK,
                    System.Windows.Forms.MessageBoxIcon.Error);

                return;
            }

            ExternalApplicationLauncher.LaunchPlaceBlockGroup(coreDllPath, blockList);
        }

		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void placePavementMarkingToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            string payItemId = string.Empty;

            string coreDllPath = Path.Combine(PELTELINAppsFilePath, @"PavementMarking\PavementMarkingToolsCore.dll");

            if (this.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                ItemXmlData itemXmlData = (ItemXmlData)this.dataGridViewFavoritePayItems.SelectedRows[0].DataBoundItem;

                payItemId = itemXmlData.PayItemId;
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(
                    "No Pay Items Selected.\n\nPlease select pay item(s) and try again",
                    "Place block Group",
                    System.Windows.Forms.MessageBoxButtons.OK,
                    System.Windows.Forms.MessageBoxIcon.Error);

                return;
            }

            ExternalApplicationLauncher.LaunchPavementMarkingTools(coreDllPath, payItemId);
        }

		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void dataGridViewFavoritePayItems_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            if (e.Button == System.Windows.Forms.MouseButtons.Right)
            {
                int currentMouseOverRow = this.dataGridViewFavoritePayItems.HitTest(e.X, e.Y).RowIndex;

                if (currentMouseOverRow >= 0)
                {
                    if (!this.dataGridViewFavoritePayItems.Rows[currentMouseOverRow].Selected)
                    {
                        this.dataGridViewFavoritePayItems.ClearSelection();
                        this.dataGridViewFavoritePayItems.Rows[currentMouseOverRow].Selected = true;
                    }

                    this.contextMenuStrip1.Show(this.dataGridViewFavoritePayItems, new System.Drawing.Point(e.X, e.Y));
                }
            }
        }

		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void assignPayItemsToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            if (EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Autodesk.AutoCAD.EditorInput.Editor ed = acadDoc.Editor;

                acadDoc.SendStringToExecute("AssignPayItemsFromFavorites ", true, false, true);
            }
        }

		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void replacePayItemsToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            if (EntityManager20.favoritePayItemsPalette.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                Document acadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                Autodesk.AutoCAD.EditorInput.Editor ed = acadDoc.Editor;

                acadDoc.SendStringToExecute("ReplacePayItemsFromFavorites ", true, false, true);
            }
        }

		/// <param name="sender"></param>
		/// <param name="e"></param>
        private void removeToolStripMenuItem_Click(object sender, System.EventArgs e)
        {
            List<ItemXmlData> itemXmlDataList = new List<ItemXmlData>();

            if (this.dataGridViewFavoritePayItems.SelectedRows.Count > 0)
            {
                foreach (System.Windows.Forms.DataGridViewRow row in this.dataGridViewFavoritePayItems.SelectedRows)
                {
                    itemXmlDataList.Add((ItemXmlData)row.DataBoundItem);
                }

                RemoveFromFavoritesList(itemXmlDataList);
            }
        }
        #endregion Methods

        private System.Windows.Forms.Button buttonClear;
        public System.Windows.Forms.DataGridView dataGridViewFavoritePayItems;
        private System.Windows.Forms.DataGridViewTextBoxColumn blockScaleDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colorDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn lineTypeDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn lineWeightDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn angleDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn attributeDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn quantityDataGridViewTextBoxColumn;
        private System.Windows.Forms.Button buttonSelectAll;
        private System.Windows.Forms.Button buttonDeselectAll;
        private System.Windows.Forms.Button buttonInvert;
        private System.Windows.Forms.ToolStrip toolStripTop;
        private System.Windows.Forms.ToolStripDropDownButton toolStripDropDownButtonFile;
        private System.Windows.Forms.ToolStripButton toolStripButtonAssignPayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonReplacePayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonFillRegion;
        private System.Windows.Forms.ToolStripButton toolStripButtonRemovePayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonEditPayitems;
        private System.Windows.Forms.ToolStripButton toolStripButtonMatchProperties;
        private System.Windows.Forms.ToolStripMenuItem openFavoritesToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveFavoritesToolStripMenuItem;
        private System.Windows.Forms.OpenFileDialog openFileDialogFavorites;
        private System.Windows.Forms.SaveFileDialog saveFileDialogFavorites;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
        private System.Windows.Forms.ToolStripMenuItem removeToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem assignPayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem replacePayItemsToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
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
        private System.Windows.Forms.ToolStripMenuItem placeBlockGroupToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem placePavementMarkingToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
    }
}
