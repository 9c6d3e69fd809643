using PELTELIN.CADD.Common.Xml.Data;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace EntityManager20
{
    partial class EntityManagerDatabaseViewerForm
    {
        private System.Windows.Forms.TreeView treeViewCategories;
        private System.Windows.Forms.DataGridView dataGridViewItems;
        private System.Windows.Forms.DataGridView dataGridViewAdhocs;
        private System.Windows.Forms.BindingSource adhocXmlDataBindingSource;
        private System.Windows.Forms.DataGridViewTextBoxColumn adhocDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridView dataGridViewPayItems;
        private System.Windows.Forms.DataGridViewTextBoxColumn cellDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colorMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn designDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn levelDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn levelNameMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn levelNumberMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn placementDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextColorDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextFontDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextJustHDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextJustVDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextLevelNameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextTHDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextTTFontDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextTWDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn pointTextWeightDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn priorityDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn setDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn styleMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn transparencyDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn useColorMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn useLevelNameMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn useLevelNumberMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn useStyleMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn useWeightMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn weightMaskDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn cellScaleDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn deductionIDDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn descriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn displayDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn factorDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn quantityFactorDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn roundingDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn roundUpDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn stringProcessingDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn useAttributeDataGridViewTextBoxColumn;
        private System.Windows.Forms.BindingSource itemXmlDataBindingSource;
        private System.Windows.Forms.BindingSource itemXmlDataBindingSource1;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemNameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemDescriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn payItemIdDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn payItemDescriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn unitOfMeasureDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethodDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethod3DDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethodDescriptionDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn blockDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn blockScaleDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn layerDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colorDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn lineTypeDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn lineWeightDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn angleDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn attributeDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn classDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn quantityDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemNameDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn itemDescriptionDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn payItemIdDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn payItemDescriptionDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn unitOfMeasureDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethodDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethod3DDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn computeMethodDescriptionDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn blockDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn blockScaleDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn layerDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn colorDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn lineTypeDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn lineWeightDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn angleDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn attributeDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn classDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn quantityDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn treeViewFullPathDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewCheckBoxColumn placeableDataGridViewCheckBoxColumn1;

        private IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
            treeViewCategories = new TreeView();
            dataGridViewItems = new DataGridView();
            itemNameDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            itemDescriptionDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            payItemIdDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            payItemDescriptionDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            unitOfMeasureDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            computeMethodDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            computeMethod3DDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            computeMethodDescriptionDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            blockDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            blockScaleDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            layerDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            colorDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            lineTypeDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            lineWeightDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            angleDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            attributeDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            classDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            quantityDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            itemXmlDataBindingSource = new BindingSource(components);
            dataGridViewAdhocs = new DataGridView();
            adhocDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            adhocXmlDataBindingSource = new BindingSource(components);
            dataGridViewPayItems = new DataGridView();
            itemXmlDataBindingSource1 = new BindingSource(components);
            itemNameDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            itemDescriptionDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            payItemIdDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            payItemDescriptionDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            unitOfMeasureDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            computeMethodDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            computeMethod3DDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            computeMethodDescriptionDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            blockDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            blockScaleDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            layerDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            colorDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            lineTypeDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            lineWeightDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            angleDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            attributeDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            classDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            quantityDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            treeViewFullPathDataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            placeableDataGridViewCheckBoxColumn1 = new DataGridViewCheckBoxColumn();
            ((System.ComponentModel.ISupportInitialize)dataGridViewItems).BeginInit();
            ((System.ComponentModel.ISupportInitialize)itemXmlDataBindingSource).BeginInit();
            ((System.ComponentModel.ISupportInitialize)dataGridViewAdhocs).BeginInit();
            ((System.ComponentModel.ISupportInitialize)adhocXmlDataBindingSource).BeginInit();
            ((System.ComponentModel.ISupportInitialize)dataGridViewPayItems).BeginInit();
            ((System.ComponentModel.ISupportInitialize)itemXmlDataBindingSource1).BeginInit();
            SuspendLayout();
            // 
            // treeViewCategories
            // 
            treeViewCategories.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            treeViewCategories.Location = new Point(12, 12);
            treeViewCategories.Name = "treeViewCategories";
            treeViewCategories.Size = new Size(326, 748);
            treeViewCategories.TabIndex = 0;
            treeViewCategories.AfterSelect += new TreeViewEventHandler(treeViewCategories_AfterSelect);
            // 
            // dataGridViewItems
            // 
            dataGridViewItems.AllowUserToAddRows = false;
            dataGridViewItems.AllowUserToDeleteRows = false;
            dataGridViewItems.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            dataGridViewItems.AutoGenerateColumns = false;
            dataGridViewItems.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewItems.Columns.AddRange(new DataGridViewColumn[]{
                    this.itemNameDataGridViewTextBoxColumn,
                    this.itemDescriptionDataGridViewTextBoxColumn,
                    this.payItemIdDataGridViewTextBoxColumn,
                    this.payItemDescriptionDataGridViewTextBoxColumn,
                    this.unitOfMeasureDataGridViewTextBoxColumn,
                    this.computeMethodDataGridViewTextBoxColumn,
                    this.computeMethod3DDataGridViewTextBoxColumn,
                    this.computeMethodDescriptionDataGridViewTextBoxColumn,
                    this.blockDataGridViewTextBoxColumn,
                    this.blockScaleDataGridViewTextBoxColumn,
                    this.layerDataGridViewTextBoxColumn,
                    this.colorDataGridViewTextBoxColumn,
                    this.lineTypeDataGridViewTextBoxColumn,
                    this.lineWeightDataGridViewTextBoxColumn,
                    this.angleDataGridViewTextBoxColumn,
                    this.attributeDataGridViewTextBoxColumn,
                    this.classDataGridViewTextBoxColumn,
                    this.quantityDataGridViewTextBoxColumn});
            dataGridViewItems.DataSource = this.itemXmlDataBindingSource;
            dataGridViewItems.Location = new Point(344, 12);
            dataGridViewItems.Name = "dataGridViewItems";
            dataGridViewItems.ReadOnly = true;
            dataGridViewItems.RowHeadersVisible = false;
            dataGridViewItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dataGridViewItems.Size = new Size(1172, 412);
            dataGridViewItems.TabIndex = 1;
            dataGridViewItems.SelectionChanged += new System.EventHandler(dataGridViewItems_SelectionChanged);
            // 
            // itemNameDataGridViewTextBoxColumn
            // 
            itemNameDataGridViewTextBoxColumn.DataPropertyName = "ItemName";
            itemNameDataGridViewTextBoxColumn.HeaderText = "ItemName";
            itemNameDataGridViewTextBoxColumn.Name = "itemNameDataGridViewTextBoxColumn";
            itemNameDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // itemDescriptionDataGridViewTextBoxColumn
            // 
            itemDescriptionDataGridViewTextBoxColumn.DataPropertyName = "ItemDescription";
            itemDescriptionDataGridViewTextBoxColumn.HeaderText = "ItemDescription";
            itemDescriptionDataGridViewTextBoxColumn.Name = "itemDescriptionDataGridViewTextBoxColumn";
            itemDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // payItemIdDataGridViewTextBoxColumn
            // 
            payItemIdDataGridViewTextBoxColumn.DataPropertyName = "PayItemId";
            payItemIdDataGridViewTextBoxColumn.HeaderText = "PayItemId";
            payItemIdDataGridViewTextBoxColumn.Name = "payItemIdDataGridViewTextBoxColumn";
            payItemIdDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // payItemDescriptionDataGridViewTextBoxColumn
            // 
            payItemDescriptionDataGridViewTextBoxColumn.DataPropertyName = "PayItemDescription";
            payItemDescriptionDataGridViewTextBoxColumn.HeaderText = "PayItemDescription";
            payItemDescriptionDataGridViewTextBoxColumn.Name = "payItemDescriptionDataGridViewTextBoxColumn";
            payItemDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // unitOfMeasureDataGridViewTextBoxColumn
            // 
            unitOfMeasureDataGridViewTextBoxColumn.DataPropertyName = "UnitOfMeasure";
            unitOfMeasureDataGridViewTextBoxColumn.HeaderText = "UnitOfMeasure";
            unitOfMeasureDataGridViewTextBoxColumn.Name = "unitOfMeasureDataGridViewTextBoxColumn";
            unitOfMeasureDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // computeMethodDataGridViewTextBoxColumn
            // 
            computeMethodDataGridViewTextBoxColumn.DataPropertyName = "ComputeMethod";
            computeMethodDataGridViewTextBoxColumn.HeaderText = "ComputeMethod";
            computeMethodDataGridViewTextBoxColumn.Name = "computeMethodDataGridViewTextBoxColumn";
            computeMethodDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // computeMethod3DDataGridViewTextBoxColumn
            // 
            computeMethod3DDataGridViewTextBoxColumn.DataPropertyName = "ComputeMethod3D";
            computeMethod3DDataGridViewTextBoxColumn.HeaderText = "ComputeMethod3D";
            computeMethod3DDataGridViewTextBoxColumn.Name = "computeMethod3DDataGridViewTextBoxColumn";
            computeMethod3DDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // computeMethodDescriptionDataGridViewTextBoxColumn
            // 
            computeMethodDescriptionDataGridViewTextBoxColumn.DataPropertyName = "ComputeMethodDescription";
            computeMethodDescriptionDataGridViewTextBoxColumn.HeaderText = "ComputeMethodDescription";
            computeMethodDescriptionDataGridViewTextBoxColumn.Name = "computeMethodDescriptionDataGridViewTextBoxColumn";
            computeMethodDescriptionDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // blockDataGridViewTextBoxColumn
            // 
            blockDataGridViewTextBoxColumn.DataPropertyName = "Block";
            blockDataGridViewTextBoxColumn.HeaderText = "Block";
            blockDataGridViewTextBoxColumn.Name = "blockDataGridViewTextBoxColumn";
            blockDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // blockScaleDataGridViewTextBoxColumn
            // 
            blockScaleDataGridViewTextBoxColumn.DataPropertyName = "BlockScale";
            blockScaleDataGridViewTextBoxColumn.HeaderText = "BlockScale";
            blockScaleDataGridViewTextBoxColumn.Name = "blockScaleDataGridViewTextBoxColumn";
            blockScaleDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // layerDataGridViewTextBoxColumn
            // 
            layerDataGridViewTextBoxColumn.DataPropertyName = "Layer";
            layerDataGridViewTextBoxColumn.HeaderText = "Layer";
            layerDataGridViewTextBoxColumn.Name = "layerDataGridViewTextBoxColumn";
            layerDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // colorDataGridViewTextBoxColumn
            // 
            colorDataGridViewTextBoxColumn.DataPropertyName = "Color";
            colorDataGridViewTextBoxColumn.HeaderText = "Color";
            colorDataGridViewTextBoxColumn.Name = "colorDataGridViewTextBoxColumn";
            colorDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // lineTypeDataGridViewTextBoxColumn
            // 
            lineTypeDataGridViewTextBoxColumn.DataPropertyName = "LineType";
            lineTypeDataGridViewTextBoxColumn.HeaderText = "LineType";
            lineTypeDataGridViewTextBoxColumn.Name = "lineTypeDataGridViewTextBoxColumn";
            lineTypeDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // lineWeightDataGridViewTextBoxColumn
            // 
            lineWeightDataGridViewTextBoxColumn.DataPropertyName = "LineWeight";
            lineWeightDataGridViewTextBoxColumn.HeaderText = "LineWeight";
            lineWeightDataGridViewTextBoxColumn.Name = "lineWeightDataGridViewTextBoxColumn";
            lineWeightDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // angleDataGridViewTextBoxColumn
            // 
            angleDataGridViewTextBoxColumn.DataPropertyName = "Angle";
            angleDataGridViewTextBoxColumn.HeaderText = "Angle";
            angleDataGridViewTextBoxColumn.Name = "angleDataGridViewTextBoxColumn";
            angleDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // attributeDataGridViewTextBoxColumn
            // 
            attributeDataGridViewTextBoxColumn.DataPropertyName = "Attribute";
            attributeDataGridViewTextBoxColumn.HeaderText = "Attribute";
            attributeDataGridViewTextBoxColumn.Name = "attributeDataGridViewTextBoxColumn";
            attributeDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // classDataGridViewTextBoxColumn
            // 
            classDataGridViewTextBoxColumn.DataPropertyName = "Class";
            classDataGridViewTextBoxColumn.HeaderText = "Class";
            classDataGridViewTextBoxColumn.Name = "classDataGridViewTextBoxColumn";
            classDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // quantityDataGridViewTextBoxColumn
            // 
            quantityDataGridViewTextBoxColumn.DataPropertyName = "Quantity";
            quantityDataGridViewTextBoxColumn.HeaderText = "Quantity";
            quantityDataGridViewTextBoxColumn.Name = "quantityDataGridViewTextBoxColumn";
            quantityDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // itemXmlDataBindingSource
            // 
            itemXmlDataBindingSource.DataSource = typeof(ItemXmlData);
            // 
            // dataGridViewAdhocs
            // 
            dataGridViewAdhocs.AllowUserToAddRows = false;
            dataGridViewAdhocs.AllowUserToDeleteRows = false;
            dataGridViewAdhocs.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            dataGridViewAdhocs.AutoGenerateColumns = false;
            dataGridViewAdhocs.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewAdhocs.Columns.AddRange(new DataGridViewColumn[]{
                    this.adhocDataGridViewTextBoxColumn});
            dataGridViewAdhocs.DataSource = this.adhocXmlDataBindingSource;
            dataGridViewAdhocs.Location = new Point(1233, 430);
            dataGridViewAdhocs.Name = "dataGridViewAdhocs";
            dataGridViewAdhocs.ReadOnly = true;
            dataGridViewAdhocs.RowHeadersVisible = false;
            dataGridViewAdhocs.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dataGridViewAdhocs.Size = new Size(283, 330);
            dataGridViewAdhocs.TabIndex = 2;
            // 
            // adhocDataGridViewTextBoxColumn
            // 
            adhocDataGridViewTextBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            adhocDataGridViewTextBoxColumn.DataPropertyName = "Adhoc";
            adhocDataGridViewTextBoxColumn.HeaderText = "Adhoc";
            adhocDataGridViewTextBoxColumn.Name = "adhocDataGridViewTextBoxColumn";
            adhocDataGridViewTextBoxColumn.ReadOnly = true;
            // 
            // adhocXmlDataBindingSource
            // 
            adhocXmlDataBindingSource.DataSource = typeof(AdhocXmlData);
            // 
            // dataGridViewPayItems
            // 
            dataGridViewPayItems.AllowUserToAddRows = false;
            dataGridViewPayItems.AllowUserToDeleteRows = false;
            dataGridViewPayItems.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            dataGridViewPayItems.AutoGenerateColumns = false;
            dataGridViewPayItems.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewPayItems.Columns.AddRange(new DataGridViewColumn[]{
                    this.itemNameDataGridViewTextBoxColumn1,
                    this.itemDescriptionDataGridViewTextBoxColumn1,
                    this.payItemIdDataGridViewTextBoxColumn1,
                    this.payItemDescriptionDataGridViewTextBoxColumn1,
                    this.unitOfMeasureDataGridViewTextBoxColumn1,
                    this.computeMethodDataGridViewTextBoxColumn1,
                    this.computeMethod3DDataGridViewTextBoxColumn1,
                    this.computeMethodDescriptionDataGridViewTextBoxColumn1,
                    this.blockDataGridViewTextBoxColumn1,
                    this.blockScaleDataGridViewTextBoxColumn1,
                    this.layerDataGridViewTextBoxColumn1,
                    this.colorDataGridViewTextBoxColumn1,
                    this.lineTypeDataGridViewTextBoxColumn1,
                    this.lineWeightDataGridViewTextBoxColumn1,
                    this.angleDataGridViewTextBoxColumn1,
                    this.attributeDataGridViewTextBoxColumn1,
                    this.classDataGridViewTextBoxColumn1,
                    this.quantityDataGridViewTextBoxColumn1,
                    this.treeViewFullPathDataGridViewTextBoxColumn1,
                    this.placeableDataGridViewCheckBoxColumn1});
            dataGridViewPayItems.DataSource = this.itemXmlDataBindingSource1;
            dataGridViewPayItems.Location = new Point(344, 430);
            dataGridViewPayItems.MultiSelect = false;
            dataGridViewPayItems.Name = "dataGridViewPayItems";
            dataGridViewPayItems.ReadOnly = true;
            dataGridViewPayItems.RowHeadersVisible = false;
            dataGridViewPayItems.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dataGridViewPayItems.Size = new Size(883, 330);
            dataGridViewPayItems.TabIndex = 3;
            // 
            // itemXmlDataBindingSource1
            // 
            itemXmlDataBindingSource1.DataSource = typeof(PELTELIN.CADD.Common.Xml.Data.ItemXmlData);
            // 
            // itemNameDataGridViewTextBoxColumn1
            // 
            itemNameDataGridViewTextBoxColumn1.DataPropertyName = "ItemName";
            itemNameDataGridViewTextBoxColumn1.HeaderText = "ItemName";
            itemNameDataGridViewTextBoxColumn1.Name = "itemNameDataGridViewTextBoxColumn1";
            itemNameDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // itemDescriptionDataGridViewTextBoxColumn1
            // 
            itemDescriptionDataGridViewTextBoxColumn1.DataPropertyName = "ItemDescription";
            itemDescriptionDataGridViewTextBoxColumn1.HeaderText = "ItemDescription";
            itemDescriptionDataGridViewTextBoxColumn1.Name = "itemDescriptionDataGridViewTextBoxColumn1";
            itemDescriptionDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // payItemIdDataGridViewTextBoxColumn1
            // 
            payItemIdDataGridViewTextBoxColumn1.DataPropertyName = "PayItemId";
            payItemIdDataGridViewTextBoxColumn1.HeaderText = "PayItemId";
            payItemIdDataGridViewTextBoxColumn1.Name = "payItemIdDataGridViewTextBoxColumn1";
            payItemIdDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // payItemDescriptionDataGridViewTextBoxColumn1
            // 
            payItemDescriptionDataGridViewTextBoxColumn1.DataPropertyName = "PayItemDescription";
            payItemDescriptionDataGridViewTextBoxColumn1.HeaderText = "PayItemDescription";
            payItemDescriptionDataGridViewTextBoxColumn1.Name = "payItemDescriptionDataGridViewTextBoxColumn1";
            payItemDescriptionDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // unitOfMeasureDataGridViewTextBoxColumn1
            // 
            unitOfMeasureDataGridViewTextBoxColumn1.DataPropertyName = "UnitOfMeasure";
            unitOfMeasureDataGridViewTextBoxColumn1.HeaderText = "UnitOfMeasure";
            unitOfMeasureDataGridViewTextBoxColumn1.Name = "unitOfMeasureDataGridViewTextBoxColumn1";
            unitOfMeasureDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // computeMethodDataGridViewTextBoxColumn1
            // 
            computeMethodDataGridViewTextBoxColumn1.DataPropertyName = "ComputeMethod";
            computeMethodDataGridViewTextBoxColumn1.HeaderText = "ComputeMethod";
            computeMethodDataGridViewTextBoxColumn1.Name = "computeMethodDataGridViewTextBoxColumn1";
            computeMethodDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // computeMethod3DDataGridViewTextBoxColumn1
            // 
            computeMethod3DDataGridViewTextBoxColumn1.DataPropertyName = "ComputeMethod3D";
            computeMethod3DDataGridViewTextBoxColumn1.HeaderText = "ComputeMethod3D";
            computeMethod3DDataGridViewTextBoxColumn1.Name = "computeMethod3DDataGridViewTextBoxColumn1";
            computeMethod3DDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // computeMethodDescriptionDataGridViewTextBoxColumn1
            // 
            computeMethodDescriptionDataGridViewTextBoxColumn1.DataPropertyName = "ComputeMethodDescription";
            computeMethodDescriptionDataGridViewTextBoxColumn1.HeaderText = "ComputeMethodDescription";
            computeMethodDescriptionDataGridViewTextBoxColumn1.Name = "computeMethodDescriptionDataGridViewTextBoxColumn1";
            computeMethodDescriptionDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // blockDataGridViewTextBoxColumn1
            // 
            blockDataGridViewTextBoxColumn1.DataPropertyName = "Block";
            blockDataGridViewTextBoxColumn1.HeaderText = "Block";
            blockDataGridViewTextBoxColumn1.Name = "blockDataGridViewTextBoxColumn1";
            blockDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // blockScaleDataGridViewTextBoxColumn1
            // 
            blockScaleDataGridViewTextBoxColumn1.DataPropertyName = "BlockScale";
            blockScaleDataGridViewTextBoxColumn1.HeaderText = "BlockScale";
            blockScaleDataGridViewTextBoxColumn1.Name = "blockScaleDataGridViewTextBoxColumn1";
            blockScaleDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // layerDataGridViewTextBoxColumn1
            // 
            layerDataGridViewTextBoxColumn1.DataPropertyName = "Layer";
            layerDataGridViewTextBoxColumn1.HeaderText = "Layer";
            layerDataGridViewTextBoxColumn1.Name = "layerDataGridViewTextBoxColumn1";
            layerDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // colorDataGridViewTextBoxColumn1
            // 
            colorDataGridViewTextBoxColumn1.DataPropertyName = "Color";
            colorDataGridViewTextBoxColumn1.HeaderText = "Color";
            colorDataGridViewTextBoxColumn1.Name = "colorDataGridViewTextBoxColumn1";
            colorDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // lineTypeDataGridViewTextBoxColumn1
            // 
            lineTypeDataGridViewTextBoxColumn1.DataPropertyName = "LineType";
            lineTypeDataGridViewTextBoxColumn1.HeaderText = "LineType";
            lineTypeDataGridViewTextBoxColumn1.Name = "lineTypeDataGridViewTextBoxColumn1";
            lineTypeDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // lineWeightDataGridViewTextBoxColumn1
            // 
            lineWeightDataGridViewTextBoxColumn1.DataPropertyName = "LineWeight";
            lineWeightDataGridViewTextBoxColumn1.HeaderText = "LineWeight";
            lineWeightDataGridViewTextBoxColumn1.Name = "lineWeightDataGridViewTextBoxColumn1";
            lineWeightDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // angleDataGridViewTextBoxColumn1
            // 
            angleDataGridViewTextBoxColumn1.DataPropertyName = "Angle";
            angleDataGridViewTextBoxColumn1.HeaderText = "Angle";
            angleDataGridViewTextBoxColumn1.Name = "angleDataGridViewTextBoxColumn1";
            angleDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // attributeDataGridViewTextBoxColumn1
            // 
            attributeDataGridViewTextBoxColumn1.DataPropertyName = "Attribute";
            attributeDataGridViewTextBoxColumn1.HeaderText = "Attribute";
            attributeDataGridViewTextBoxColumn1.Name = "attributeDataGridViewTextBoxColumn1";
            attributeDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // classDataGridViewTextBoxColumn1
            // 
            classDataGridViewTextBoxColumn1.DataPropertyName = "Class";
            classDataGridViewTextBoxColumn1.HeaderText = "Class";
            classDataGridViewTextBoxColumn1.Name = "classDataGridViewTextBoxColumn1";
            classDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // quantityDataGridViewTextBoxColumn1
            // 
            quantityDataGridViewTextBoxColumn1.DataPropertyName = "Quantity";
            quantityDataGridViewTextBoxColumn1.HeaderText = "Quantity";
            quantityDataGridViewTextBoxColumn1.Name = "quantityDataGridViewTextBoxColumn1";
            quantityDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // treeViewFullPathDataGridViewTextBoxColumn1
            // 
            treeViewFullPathDataGridViewTextBoxColumn1.DataPropertyName = "TreeViewFullPath";
            treeViewFullPathDataGridViewTextBoxColumn1.HeaderText = "TreeViewFullPath";
            treeViewFullPathDataGridViewTextBoxColumn1.Name = "treeViewFullPathDataGridViewTextBoxColumn1";
            treeViewFullPathDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // placeableDataGridViewCheckBoxColumn1
            // 
            placeableDataGridViewCheckBoxColumn1.DataPropertyName = "Placeable";
            placeableDataGridViewCheckBoxColumn1.HeaderText = "Placeable";
            placeableDataGridViewCheckBoxColumn1.Name = "placeableDataGridViewCheckBoxColumn1";
            placeableDataGridViewCheckBoxColumn1.ReadOnly = true;
            // 
            // EntityManagerDatabaseViewerForm
            // 
            AutoScaleDimensions = new SizeF(7F, 15F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(1528, 772);
            Controls.Add(dataGridViewPayItems);
            Controls.Add(dataGridViewAdhocs);
            Controls.Add(dataGridViewItems);
            Controls.Add(treeViewCategories);
            Name = "EntityManagerDatabaseViewerForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "EntityManagerPayitemDatabase.xml";
            Load += new EventHandler(EntityManagerPayitemDatabaseForm_Load);
            ((System.ComponentModel.ISupportInitialize)dataGridViewItems).EndInit();
            ((System.ComponentModel.ISupportInitialize)itemXmlDataBindingSource).EndInit();
            ((System.ComponentModel.ISupportInitialize)dataGridViewAdhocs).EndInit();
            ((System.ComponentModel.ISupportInitialize)adhocXmlDataBindingSource).EndInit();
            ((System.ComponentModel.ISupportInitialize)dataGridViewPayItems).EndInit();
            ((System.ComponentModel.ISupportInitialize)itemXmlDataBindingSource1).EndInit();
            ResumeLayout(false);
        }
    }
}
