<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<System.Runtime.Versioning.SupportedOSPlatform("windows")>
Partial Class frmShowBlocks
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ImageListLarge = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageListSmall = New System.Windows.Forms.ImageList(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ToolStripMenuItemFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemAddDWG = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.RefreshToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripComboBoxBlockLibraries = New System.Windows.Forms.ToolStripComboBox()
        Me.ViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LargeIconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SmallIconToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DetailsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListViewBlockLibrary = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ContextMenuStripListView = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItemCopyLocal = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemLayoutSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorTop = New System.Windows.Forms.ToolStripSeparator()
        Me.SelectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InverseSelectionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectGraphicsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemClearChecked = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorMiddle = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemDeleteChecked = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemEditSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemCreateBlockIcons = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorBottom = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItemConvertSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZoomToToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1.SuspendLayout()
        Me.ContextMenuStripListView.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageListLarge
        '
        Me.ImageListLarge.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageListLarge.ImageSize = New System.Drawing.Size(64, 64)
        Me.ImageListLarge.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageListSmall
        '
        Me.ImageListSmall.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageListSmall.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListSmall.TransparentColor = System.Drawing.Color.Transparent
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemFile, Me.ToolStripComboBoxBlockLibraries, Me.ViewToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(7, 2, 0, 2)
        Me.MenuStrip1.Size = New System.Drawing.Size(803, 27)
        Me.MenuStrip1.TabIndex = 3
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ToolStripMenuItemFile
        '
        Me.ToolStripMenuItemFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripMenuItemFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemAddDWG, Me.ToolStripSeparator3, Me.RefreshToolStripMenuItem})
        Me.ToolStripMenuItemFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemFile.Name = "ToolStripMenuItemFile"
        Me.ToolStripMenuItemFile.Size = New System.Drawing.Size(37, 23)
        Me.ToolStripMenuItemFile.Text = "File"
        Me.ToolStripMenuItemFile.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'ToolStripMenuItemAddDWG
        '
        Me.ToolStripMenuItemAddDWG.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripMenuItemAddDWG.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemAddDWG.Name = "ToolStripMenuItemAddDWG"
        Me.ToolStripMenuItemAddDWG.Size = New System.Drawing.Size(130, 22)
        Me.ToolStripMenuItemAddDWG.Text = "Open/Add"
        Me.ToolStripMenuItemAddDWG.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.ToolStripMenuItemAddDWG.ToolTipText = "Open any drawing document and list block items."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(127, 6)
        '
        'RefreshToolStripMenuItem
        '
        Me.RefreshToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.RefreshToolStripMenuItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.RefreshToolStripMenuItem.Name = "RefreshToolStripMenuItem"
        Me.RefreshToolStripMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.RefreshToolStripMenuItem.Text = "Refresh"
        Me.RefreshToolStripMenuItem.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        Me.RefreshToolStripMenuItem.ToolTipText = "Read the currently selected document and display block items."
        '
        'ToolStripComboBoxBlockLibraries
        '
        Me.ToolStripComboBoxBlockLibraries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ToolStripComboBoxBlockLibraries.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.ToolStripComboBoxBlockLibraries.Name = "ToolStripComboBoxBlockLibraries"
        Me.ToolStripComboBoxBlockLibraries.Size = New System.Drawing.Size(163, 23)
        '
        'ViewToolStripMenuItem
        '
        Me.ViewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LargeIconToolStripMenuItem, Me.SmallIconToolStripMenuItem, Me.ListToolStripMenuItem, Me.DetailsToolStripMenuItem})
        Me.ViewToolStripMenuItem.Name = "ViewToolStripMenuItem"
        Me.ViewToolStripMenuItem.Size = New System.Drawing.Size(44, 23)
        Me.ViewToolStripMenuItem.Text = "View"
        '
        'LargeIconToolStripMenuItem
        '
        Me.LargeIconToolStripMenuItem.Name = "LargeIconToolStripMenuItem"
        Me.LargeIconToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.LargeIconToolStripMenuItem.Text = "&LargeIcon"
        '
        'SmallIconToolStripMenuItem
        '
        Me.SmallIconToolStripMenuItem.Name = "SmallIconToolStripMenuItem"
        Me.SmallIconToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.SmallIconToolStripMenuItem.Text = "&SmallIcon"
        '
        'ListToolStripMenuItem
        '
        Me.ListToolStripMenuItem.Name = "ListToolStripMenuItem"
        Me.ListToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ListToolStripMenuItem.Text = "&List"
        '
        'DetailsToolStripMenuItem
        '
        Me.DetailsToolStripMenuItem.Checked = True
        Me.DetailsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DetailsToolStripMenuItem.Name = "DetailsToolStripMenuItem"
        Me.DetailsToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.DetailsToolStripMenuItem.Text = "&Details"
        '
        'ListViewBlockLibrary
        '
        Me.ListViewBlockLibrary.CheckBoxes = True
        Me.ListViewBlockLibrary.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
        Me.ListViewBlockLibrary.ContextMenuStrip = Me.ContextMenuStripListView
        Me.ListViewBlockLibrary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewBlockLibrary.FullRowSelect = True
        Me.ListViewBlockLibrary.GridLines = True
        Me.ListViewBlockLibrary.LabelEdit = True
        Me.ListViewBlockLibrary.LargeImageList = Me.ImageListLarge
        Me.ListViewBlockLibrary.Location = New System.Drawing.Point(0, 27)
        Me.ListViewBlockLibrary.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ListViewBlockLibrary.Name = "ListViewBlockLibrary"
        Me.ListViewBlockLibrary.Size = New System.Drawing.Size(803, 443)
        Me.ListViewBlockLibrary.SmallImageList = Me.ImageListSmall
        Me.ListViewBlockLibrary.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.ListViewBlockLibrary.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.ListViewBlockLibrary, "Right-click for options.  Left-click to edit name.")
        Me.ListViewBlockLibrary.UseCompatibleStateImageBehavior = False
        Me.ListViewBlockLibrary.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Block Name"
        Me.ColumnHeader1.Width = 110
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Annotative"
        Me.ColumnHeader2.Width = 110
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Scaling Type"
        Me.ColumnHeader3.Width = 110
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "IsDynamicblock"
        Me.ColumnHeader4.Width = 110
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Scale"
        Me.ColumnHeader5.Width = 110
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Rotation"
        Me.ColumnHeader6.Width = 110
        '
        'ContextMenuStripListView
        '
        Me.ContextMenuStripListView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemCopyLocal, Me.ToolStripMenuItemLayoutSelected, Me.ToolStripSeparatorTop, Me.SelectAllToolStripMenuItem, Me.InverseSelectionToolStripMenuItem, Me.SelectGraphicsToolStripMenuItem, Me.ToolStripMenuItemClearChecked, Me.ToolStripSeparatorMiddle, Me.ToolStripMenuItemDeleteChecked, Me.ToolStripMenuItemEditSelected, Me.ToolStripMenuItemCreateBlockIcons, Me.ToolStripSeparatorBottom, Me.ToolStripMenuItemConvertSelected, Me.ZoomToToolStripMenuItem})
        Me.ContextMenuStripListView.Name = "ContextMenuStripListView"
        Me.ContextMenuStripListView.Size = New System.Drawing.Size(211, 264)
        '
        'ToolStripMenuItemCopyLocal
        '
        Me.ToolStripMenuItemCopyLocal.Name = "ToolStripMenuItemCopyLocal"
        Me.ToolStripMenuItemCopyLocal.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemCopyLocal.Text = "Copy Checked Local"
        Me.ToolStripMenuItemCopyLocal.ToolTipText = "Copy block definitions from a block library or drawing to the current drawing doc" &
    "ument."
        '
        'ToolStripMenuItemLayoutSelected
        '
        Me.ToolStripMenuItemLayoutSelected.Name = "ToolStripMenuItemLayoutSelected"
        Me.ToolStripMenuItemLayoutSelected.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemLayoutSelected.Text = "Layout Checked"
        Me.ToolStripMenuItemLayoutSelected.ToolTipText = "Insert each check block in to a grid layout for graphical display."
        '
        'ToolStripSeparatorTop
        '
        Me.ToolStripSeparatorTop.Name = "ToolStripSeparatorTop"
        Me.ToolStripSeparatorTop.Size = New System.Drawing.Size(207, 6)
        '
        'SelectAllToolStripMenuItem
        '
        Me.SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        Me.SelectAllToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SelectAllToolStripMenuItem.Text = "Select All"
        Me.SelectAllToolStripMenuItem.ToolTipText = "Select and check all block items."
        '
        'InverseSelectionToolStripMenuItem
        '
        Me.InverseSelectionToolStripMenuItem.Name = "InverseSelectionToolStripMenuItem"
        Me.InverseSelectionToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.InverseSelectionToolStripMenuItem.Text = "Inverse Select"
        Me.InverseSelectionToolStripMenuItem.ToolTipText = "Inverse the current checked block items."
        '
        'SelectGraphicsToolStripMenuItem
        '
        Me.SelectGraphicsToolStripMenuItem.Name = "SelectGraphicsToolStripMenuItem"
        Me.SelectGraphicsToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.SelectGraphicsToolStripMenuItem.Text = "Check by Graphics"
        Me.SelectGraphicsToolStripMenuItem.ToolTipText = "Select blocks from the drawing to check items."
        '
        'ToolStripMenuItemClearChecked
        '
        Me.ToolStripMenuItemClearChecked.Name = "ToolStripMenuItemClearChecked"
        Me.ToolStripMenuItemClearChecked.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemClearChecked.Text = "Clear Checked"
        Me.ToolStripMenuItemClearChecked.ToolTipText = "Clear the checks for all list items."
        '
        'ToolStripSeparatorMiddle
        '
        Me.ToolStripSeparatorMiddle.Name = "ToolStripSeparatorMiddle"
        Me.ToolStripSeparatorMiddle.Size = New System.Drawing.Size(207, 6)
        '
        'ToolStripMenuItemDeleteChecked
        '
        Me.ToolStripMenuItemDeleteChecked.Name = "ToolStripMenuItemDeleteChecked"
        Me.ToolStripMenuItemDeleteChecked.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemDeleteChecked.Text = "Delete Checked"
        Me.ToolStripMenuItemDeleteChecked.ToolTipText = "Delete block definitions and all references from this drawing document."
        '
        'ToolStripMenuItemEditSelected
        '
        Me.ToolStripMenuItemEditSelected.Name = "ToolStripMenuItemEditSelected"
        Me.ToolStripMenuItemEditSelected.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemEditSelected.Text = "Edit Checked Block(s)"
        Me.ToolStripMenuItemEditSelected.ToolTipText = "Edit attibutes available to apply to new blocks during conversion."
        '
        'ToolStripMenuItemCreateBlockIcons
        '
        Me.ToolStripMenuItemCreateBlockIcons.Name = "ToolStripMenuItemCreateBlockIcons"
        Me.ToolStripMenuItemCreateBlockIcons.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemCreateBlockIcons.Text = "Create Checked Icon(s)"
        Me.ToolStripMenuItemCreateBlockIcons.ToolTipText = "Create block icon images for current drawing document."
        '
        'ToolStripSeparatorBottom
        '
        Me.ToolStripSeparatorBottom.Name = "ToolStripSeparatorBottom"
        Me.ToolStripSeparatorBottom.Size = New System.Drawing.Size(207, 6)
        '
        'ToolStripMenuItemConvertSelected
        '
        Me.ToolStripMenuItemConvertSelected.Name = "ToolStripMenuItemConvertSelected"
        Me.ToolStripMenuItemConvertSelected.Size = New System.Drawing.Size(210, 22)
        Me.ToolStripMenuItemConvertSelected.Text = "Convert Checked Block(s)"
        Me.ToolStripMenuItemConvertSelected.ToolTipText = "Convert checked blocks as found in current drawing document."
        '
        'ZoomToToolStripMenuItem
        '
        Me.ZoomToToolStripMenuItem.Name = "ZoomToToolStripMenuItem"
        Me.ZoomToToolStripMenuItem.Size = New System.Drawing.Size(210, 22)
        Me.ZoomToToolStripMenuItem.Text = "Zoom-To"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        Me.OpenFileDialog1.Filter = "Drawing Files|*.dwg|Template Files|*.dwt|All files|*.*"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 470)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(803, 22)
        Me.StatusStrip1.TabIndex = 6
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(39, 17)
        Me.ToolStripStatusLabel1.Text = "Ready"
        '
        'frmShowBlocks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(803, 492)
        Me.Controls.Add(Me.ListViewBlockLibrary)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "frmShowBlocks"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmShowBlocks1"
        Me.TopMost = True
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ContextMenuStripListView.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ImageListLarge As ImageList
    Friend WithEvents ImageListSmall As ImageList
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents ToolStripComboBoxBlockLibraries As ToolStripComboBox
    Friend WithEvents ListViewBlockLibrary As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents ToolStripMenuItemFile As ToolStripMenuItem
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents ToolStripMenuItemAddDWG As ToolStripMenuItem
    Friend WithEvents RefreshToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents ContextMenuStripListView As ContextMenuStrip
    Friend WithEvents ToolStripMenuItemDeleteChecked As ToolStripMenuItem
    Friend WithEvents InverseSelectionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SelectAllToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorMiddle As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemCreateBlockIcons As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemCopyLocal As ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorTop As ToolStripSeparator
    Friend WithEvents ToolStripSeparatorBottom As ToolStripSeparator
    Friend WithEvents ToolStripMenuItemConvertSelected As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemLayoutSelected As ToolStripMenuItem
    Friend WithEvents ColumnHeader5 As ColumnHeader
    Friend WithEvents ToolStripMenuItemEditSelected As ToolStripMenuItem
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents ViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LargeIconToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SmallIconToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DetailsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SelectGraphicsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItemClearChecked As ToolStripMenuItem
    Friend WithEvents ColumnHeader6 As ColumnHeader
    Friend WithEvents ZoomToToolStripMenuItem As ToolStripMenuItem
End Class
