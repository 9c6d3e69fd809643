<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formEditAddAEC
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageRequired = New System.Windows.Forms.TabPage()
        Me.TextBoxComputeDescription = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ComboBoxSpecYear = New System.Windows.Forms.ComboBox()
        Me.ComboBoxGroupId = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CheckBoxAddPayItem = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ComboBoxComputeMethod = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBoxDescription = New System.Windows.Forms.TextBox()
        Me.TextBoxPayItemID = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.DataGridViewAdhocs = New System.Windows.Forms.DataGridView()
        Me.ColumnAdhocName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnAdhocValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ContextMenuStripAdhocsEdit = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.InsertToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.ButtonApply = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TabControl1.SuspendLayout()
        Me.TabPageRequired.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.DataGridViewAdhocs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStripAdhocsEdit.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageRequired)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(486, 271)
        Me.TabControl1.TabIndex = 7
        '
        'TabPageRequired
        '
        Me.TabPageRequired.Controls.Add(Me.TextBoxComputeDescription)
        Me.TabPageRequired.Controls.Add(Me.Label3)
        Me.TabPageRequired.Controls.Add(Me.ComboBoxSpecYear)
        Me.TabPageRequired.Controls.Add(Me.ComboBoxGroupId)
        Me.TabPageRequired.Controls.Add(Me.Label2)
        Me.TabPageRequired.Controls.Add(Me.Label1)
        Me.TabPageRequired.Controls.Add(Me.CheckBoxAddPayItem)
        Me.TabPageRequired.Controls.Add(Me.Label9)
        Me.TabPageRequired.Controls.Add(Me.ComboBoxComputeMethod)
        Me.TabPageRequired.Controls.Add(Me.Label4)
        Me.TabPageRequired.Controls.Add(Me.TextBoxDescription)
        Me.TabPageRequired.Controls.Add(Me.TextBoxPayItemID)
        Me.TabPageRequired.Controls.Add(Me.Label5)
        Me.TabPageRequired.Controls.Add(Me.Label6)
        Me.TabPageRequired.Location = New System.Drawing.Point(4, 22)
        Me.TabPageRequired.Name = "TabPageRequired"
        Me.TabPageRequired.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageRequired.Size = New System.Drawing.Size(478, 245)
        Me.TabPageRequired.TabIndex = 0
        Me.TabPageRequired.Text = "Required Data"
        Me.TabPageRequired.UseVisualStyleBackColor = True
        '
        'TextBoxComputeDescription
        '
        Me.TextBoxComputeDescription.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.TextBoxComputeDescription.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TextBoxComputeDescription.Location = New System.Drawing.Point(111, 139)
        Me.TextBoxComputeDescription.Name = "TextBoxComputeDescription"
        Me.TextBoxComputeDescription.Size = New System.Drawing.Size(355, 20)
        Me.TextBoxComputeDescription.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.TextBoxComputeDescription, "Description for compute method")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 142)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(105, 13)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Compute Description"
        '
        'ComboBoxSpecYear
        '
        Me.ComboBoxSpecYear.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboBoxSpecYear.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.ComboBoxSpecYear.FormattingEnabled = True
        Me.ComboBoxSpecYear.Location = New System.Drawing.Point(111, 200)
        Me.ComboBoxSpecYear.Name = "ComboBoxSpecYear"
        Me.ComboBoxSpecYear.Size = New System.Drawing.Size(90, 21)
        Me.ComboBoxSpecYear.TabIndex = 7
        '
        'ComboBoxGroupId
        '
        Me.ComboBoxGroupId.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboBoxGroupId.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.ComboBoxGroupId.FormattingEnabled = True
        Me.ComboBoxGroupId.Location = New System.Drawing.Point(111, 169)
        Me.ComboBoxGroupId.Name = "ComboBoxGroupId"
        Me.ComboBoxGroupId.Size = New System.Drawing.Size(90, 21)
        Me.ComboBoxGroupId.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 202)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Spec Year"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 172)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Group Id"
        '
        'CheckBoxAddPayItem
        '
        Me.CheckBoxAddPayItem.AutoSize = True
        Me.CheckBoxAddPayItem.Location = New System.Drawing.Point(316, 50)
        Me.CheckBoxAddPayItem.Name = "CheckBoxAddPayItem"
        Me.CheckBoxAddPayItem.Size = New System.Drawing.Size(89, 17)
        Me.CheckBoxAddPayItem.TabIndex = 2
        Me.CheckBoxAddPayItem.Text = "Add Pay Item"
        Me.CheckBoxAddPayItem.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 19)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(208, 13)
        Me.Label9.TabIndex = 12
        Me.Label9.Text = "Minimum Data Required to Run Quantities."
        '
        'ComboBoxComputeMethod
        '
        Me.ComboBoxComputeMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxComputeMethod.FormattingEnabled = True
        Me.ComboBoxComputeMethod.Location = New System.Drawing.Point(111, 108)
        Me.ComboBoxComputeMethod.Name = "ComboBoxComputeMethod"
        Me.ComboBoxComputeMethod.Size = New System.Drawing.Size(355, 21)
        Me.ComboBoxComputeMethod.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(88, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Compute Method"
        '
        'TextBoxDescription
        '
        Me.TextBoxDescription.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.TextBoxDescription.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TextBoxDescription.Location = New System.Drawing.Point(111, 78)
        Me.TextBoxDescription.Name = "TextBoxDescription"
        Me.TextBoxDescription.Size = New System.Drawing.Size(355, 20)
        Me.TextBoxDescription.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.TextBoxDescription, "Description for pay item")
        '
        'TextBoxPayItemID
        '
        Me.TextBoxPayItemID.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.TextBoxPayItemID.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.TextBoxPayItemID.Location = New System.Drawing.Point(111, 48)
        Me.TextBoxPayItemID.Name = "TextBoxPayItemID"
        Me.TextBoxPayItemID.Size = New System.Drawing.Size(189, 20)
        Me.TextBoxPayItemID.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.TextBoxPayItemID, "Valid BOE pay item number ")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 82)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Description"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 52)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(62, 13)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Pay Item ID"
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.DataGridViewAdhocs)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(479, 239)
        Me.TabPage1.TabIndex = 2
        Me.TabPage1.Text = "Adhoc Data"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'DataGridViewAdhocs
        '
        Me.DataGridViewAdhocs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewAdhocs.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnAdhocName, Me.ColumnAdhocValue})
        Me.DataGridViewAdhocs.ContextMenuStrip = Me.ContextMenuStripAdhocsEdit
        Me.DataGridViewAdhocs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridViewAdhocs.Location = New System.Drawing.Point(3, 3)
        Me.DataGridViewAdhocs.Name = "DataGridViewAdhocs"
        Me.DataGridViewAdhocs.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewAdhocs.Size = New System.Drawing.Size(473, 233)
        Me.DataGridViewAdhocs.TabIndex = 1
        '
        'ColumnAdhocName
        '
        Me.ColumnAdhocName.DataPropertyName = "Name"
        Me.ColumnAdhocName.FillWeight = 203.0457!
        Me.ColumnAdhocName.HeaderText = "Name"
        Me.ColumnAdhocName.Name = "ColumnAdhocName"
        Me.ColumnAdhocName.Width = 75
        '
        'ColumnAdhocValue
        '
        Me.ColumnAdhocValue.DataPropertyName = "Value"
        Me.ColumnAdhocValue.FillWeight = 121.3102!
        Me.ColumnAdhocValue.HeaderText = "Value"
        Me.ColumnAdhocValue.Name = "ColumnAdhocValue"
        Me.ColumnAdhocValue.Width = 200
        '
        'ContextMenuStripAdhocsEdit
        '
        Me.ContextMenuStripAdhocsEdit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertToolStripMenuItem, Me.DeleteToolStripMenuItem, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem})
        Me.ContextMenuStripAdhocsEdit.Name = "ContextMenuStripAdhocsEdit"
        Me.ContextMenuStripAdhocsEdit.Size = New System.Drawing.Size(108, 92)
        '
        'InsertToolStripMenuItem
        '
        Me.InsertToolStripMenuItem.Name = "InsertToolStripMenuItem"
        Me.InsertToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.InsertToolStripMenuItem.Text = "&Insert"
        '
        'DeleteToolStripMenuItem
        '
        Me.DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        Me.DeleteToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.DeleteToolStripMenuItem.Text = "&Delete"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.CopyToolStripMenuItem.Text = "&Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(107, 22)
        Me.PasteToolStripMenuItem.Text = "&Paste"
        '
        'LabelStatus
        '
        Me.LabelStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelStatus.Location = New System.Drawing.Point(5, 15)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(307, 18)
        Me.LabelStatus.TabIndex = 14
        Me.LabelStatus.Text = "Ready"
        Me.LabelStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ButtonApply
        '
        Me.ButtonApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonApply.Location = New System.Drawing.Point(320, 13)
        Me.ButtonApply.Name = "ButtonApply"
        Me.ButtonApply.Size = New System.Drawing.Size(75, 23)
        Me.ButtonApply.TabIndex = 8
        Me.ButtonApply.Text = "OK"
        Me.ButtonApply.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(401, 13)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 9
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.LabelStatus)
        Me.Panel1.Controls.Add(Me.ButtonApply)
        Me.Panel1.Controls.Add(Me.ButtonCancel)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 271)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(486, 48)
        Me.Panel1.TabIndex = 15
        '
        'formEditAddAEC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(486, 319)
        Me.ControlBox = False
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Panel1)
        Me.MinimumSize = New System.Drawing.Size(502, 335)
        Me.Name = "formEditAddAEC"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Pay Item Edit / Add [AEC]"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPageRequired.ResumeLayout(False)
        Me.TabPageRequired.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        CType(Me.DataGridViewAdhocs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStripAdhocsEdit.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPageRequired As System.Windows.Forms.TabPage
    Friend WithEvents CheckBoxAddPayItem As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxComputeMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextBoxDescription As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxPayItemID As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents DataGridViewAdhocs As System.Windows.Forms.DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LabelStatus As System.Windows.Forms.Label
    Friend WithEvents ButtonApply As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ComboBoxSpecYear As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxGroupId As System.Windows.Forms.ComboBox
    Friend WithEvents ColumnAdhocName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnAdhocValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TextBoxComputeDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ContextMenuStripAdhocsEdit As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents InsertToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
End Class
