<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain1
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
        Me.btnBorehole = New System.Windows.Forms.Button()
        Me.txtFilename = New System.Windows.Forms.TextBox()
        Me.comboBoxAlignment = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.comboBoxSurface = New System.Windows.Forms.ComboBox()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.cbPlanGraphics = New System.Windows.Forms.CheckBox()
        Me.cbSectionView = New System.Windows.Forms.CheckBox()
        Me.txtDistanceBefore = New System.Windows.Forms.TextBox()
        Me.txtDistanceAfter = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxtTextHeight = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtHorizontalBoreScale = New System.Windows.Forms.TextBox()
        Me.cbShowBoringInfo = New System.Windows.Forms.CheckBox()
        Me.rbDistance = New System.Windows.Forms.RadioButton()
        Me.rbPercentage = New System.Windows.Forms.RadioButton()
        Me.lblAfter = New System.Windows.Forms.Label()
        Me.lblBefore = New System.Windows.Forms.Label()
        Me.lblFilename = New System.Windows.Forms.Label()
        Me.lblMaterialName = New System.Windows.Forms.Label()
        Me.txtMaterialFilename = New System.Windows.Forms.TextBox()
        Me.btnMaterial = New System.Windows.Forms.Button()
        Me.rbExcel = New System.Windows.Forms.RadioButton()
        Me.rbCSV = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ComboBoxViewAlignment = New System.Windows.Forms.ComboBox()
        Me.cbGroup = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnBorehole
        '
        Me.btnBorehole.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBorehole.Location = New System.Drawing.Point(408, 11)
        Me.btnBorehole.Name = "btnBorehole"
        Me.btnBorehole.Size = New System.Drawing.Size(28, 23)
        Me.btnBorehole.TabIndex = 0
        Me.btnBorehole.Text = "..."
        Me.btnBorehole.UseVisualStyleBackColor = True
        '
        'txtFilename
        '
        Me.txtFilename.Location = New System.Drawing.Point(185, 13)
        Me.txtFilename.Name = "txtFilename"
        Me.txtFilename.Size = New System.Drawing.Size(214, 20)
        Me.txtFilename.TabIndex = 1
        '
        'comboBoxAlignment
        '
        Me.comboBoxAlignment.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBoxAlignment.FormattingEnabled = True
        Me.comboBoxAlignment.Location = New System.Drawing.Point(160, 85)
        Me.comboBoxAlignment.Name = "comboBoxAlignment"
        Me.comboBoxAlignment.Size = New System.Drawing.Size(276, 21)
        Me.comboBoxAlignment.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(98, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Borehole Alignment"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 148)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(44, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Surface"
        '
        'comboBoxSurface
        '
        Me.comboBoxSurface.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboBoxSurface.FormattingEnabled = True
        Me.comboBoxSurface.Location = New System.Drawing.Point(160, 145)
        Me.comboBoxSurface.Name = "comboBoxSurface"
        Me.comboBoxSurface.Size = New System.Drawing.Size(276, 21)
        Me.comboBoxSurface.TabIndex = 4
        '
        'btnRun
        '
        Me.btnRun.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRun.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnRun.Location = New System.Drawing.Point(93, 413)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(240, 23)
        Me.btnRun.TabIndex = 6
        Me.btnRun.Text = "Place Borings"
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'cbPlanGraphics
        '
        Me.cbPlanGraphics.AutoSize = True
        Me.cbPlanGraphics.Checked = True
        Me.cbPlanGraphics.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbPlanGraphics.Location = New System.Drawing.Point(18, 348)
        Me.cbPlanGraphics.Name = "cbPlanGraphics"
        Me.cbPlanGraphics.Size = New System.Drawing.Size(181, 17)
        Me.cbPlanGraphics.TabIndex = 7
        Me.cbPlanGraphics.Text = "Place Bore Symbols in Plan View"
        Me.cbPlanGraphics.UseVisualStyleBackColor = True
        '
        'cbSectionView
        '
        Me.cbSectionView.AutoSize = True
        Me.cbSectionView.Checked = True
        Me.cbSectionView.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbSectionView.Location = New System.Drawing.Point(9, 19)
        Me.cbSectionView.Name = "cbSectionView"
        Me.cbSectionView.Size = New System.Drawing.Size(216, 17)
        Me.cbSectionView.TabIndex = 8
        Me.cbSectionView.Text = "Project Bore Symbols into Section Views"
        Me.cbSectionView.UseVisualStyleBackColor = True
        '
        'txtDistanceBefore
        '
        Me.txtDistanceBefore.Location = New System.Drawing.Point(136, 95)
        Me.txtDistanceBefore.Name = "txtDistanceBefore"
        Me.txtDistanceBefore.Size = New System.Drawing.Size(78, 20)
        Me.txtDistanceBefore.TabIndex = 9
        Me.txtDistanceBefore.Text = "50"
        '
        'txtDistanceAfter
        '
        Me.txtDistanceAfter.Location = New System.Drawing.Point(136, 121)
        Me.txtDistanceAfter.Name = "txtDistanceAfter"
        Me.txtDistanceAfter.Size = New System.Drawing.Size(78, 20)
        Me.txtDistanceAfter.TabIndex = 10
        Me.txtDistanceAfter.Text = "50"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.TxtTextHeight)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtHorizontalBoreScale)
        Me.GroupBox1.Controls.Add(Me.cbShowBoringInfo)
        Me.GroupBox1.Controls.Add(Me.rbDistance)
        Me.GroupBox1.Controls.Add(Me.rbPercentage)
        Me.GroupBox1.Controls.Add(Me.lblAfter)
        Me.GroupBox1.Controls.Add(Me.lblBefore)
        Me.GroupBox1.Controls.Add(Me.cbSectionView)
        Me.GroupBox1.Controls.Add(Me.txtDistanceBefore)
        Me.GroupBox1.Controls.Add(Me.txtDistanceAfter)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 185)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(421, 152)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Projection Rules"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(262, 102)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(78, 13)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "Base Text Size"
        Me.Label5.Visible = False
        '
        'TxtTextHeight
        '
        Me.TxtTextHeight.Location = New System.Drawing.Point(349, 95)
        Me.TxtTextHeight.Name = "TxtTextHeight"
        Me.TxtTextHeight.Size = New System.Drawing.Size(34, 20)
        Me.TxtTextHeight.TabIndex = 18
        Me.TxtTextHeight.Text = ".07"
        Me.TxtTextHeight.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(262, 128)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(81, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Bore Width ( ft )"
        '
        'txtHorizontalBoreScale
        '
        Me.txtHorizontalBoreScale.Location = New System.Drawing.Point(349, 121)
        Me.txtHorizontalBoreScale.Name = "txtHorizontalBoreScale"
        Me.txtHorizontalBoreScale.Size = New System.Drawing.Size(34, 20)
        Me.txtHorizontalBoreScale.TabIndex = 16
        Me.txtHorizontalBoreScale.Text = "1.5"
        '
        'cbShowBoringInfo
        '
        Me.cbShowBoringInfo.AutoSize = True
        Me.cbShowBoringInfo.Checked = True
        Me.cbShowBoringInfo.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbShowBoringInfo.Location = New System.Drawing.Point(9, 43)
        Me.cbShowBoringInfo.Name = "cbShowBoringInfo"
        Me.cbShowBoringInfo.Size = New System.Drawing.Size(191, 17)
        Me.cbShowBoringInfo.TabIndex = 15
        Me.cbShowBoringInfo.Text = "Show Boring Information in Section"
        Me.cbShowBoringInfo.UseVisualStyleBackColor = True
        '
        'rbDistance
        '
        Me.rbDistance.AutoSize = True
        Me.rbDistance.Location = New System.Drawing.Point(119, 66)
        Me.rbDistance.Name = "rbDistance"
        Me.rbDistance.Size = New System.Drawing.Size(82, 17)
        Me.rbDistance.TabIndex = 14
        Me.rbDistance.Text = "By Distance"
        Me.rbDistance.UseVisualStyleBackColor = True
        '
        'rbPercentage
        '
        Me.rbPercentage.AutoSize = True
        Me.rbPercentage.Checked = True
        Me.rbPercentage.Location = New System.Drawing.Point(9, 66)
        Me.rbPercentage.Name = "rbPercentage"
        Me.rbPercentage.Size = New System.Drawing.Size(95, 17)
        Me.rbPercentage.TabIndex = 13
        Me.rbPercentage.TabStop = True
        Me.rbPercentage.Text = "By Percentage"
        Me.rbPercentage.UseVisualStyleBackColor = True
        '
        'lblAfter
        '
        Me.lblAfter.AutoSize = True
        Me.lblAfter.Location = New System.Drawing.Point(6, 128)
        Me.lblAfter.Name = "lblAfter"
        Me.lblAfter.Size = New System.Drawing.Size(87, 13)
        Me.lblAfter.TabIndex = 12
        Me.lblAfter.Text = "Percentage After"
        '
        'lblBefore
        '
        Me.lblBefore.AutoSize = True
        Me.lblBefore.Location = New System.Drawing.Point(6, 102)
        Me.lblBefore.Name = "lblBefore"
        Me.lblBefore.Size = New System.Drawing.Size(96, 13)
        Me.lblBefore.TabIndex = 11
        Me.lblBefore.Text = "Percentage Before"
        '
        'lblFilename
        '
        Me.lblFilename.AutoSize = True
        Me.lblFilename.Location = New System.Drawing.Point(88, 16)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(91, 13)
        Me.lblFilename.TabIndex = 12
        Me.lblFilename.Text = "Borehole filename"
        '
        'lblMaterialName
        '
        Me.lblMaterialName.AutoSize = True
        Me.lblMaterialName.Location = New System.Drawing.Point(88, 47)
        Me.lblMaterialName.Name = "lblMaterialName"
        Me.lblMaterialName.Size = New System.Drawing.Size(86, 13)
        Me.lblMaterialName.TabIndex = 15
        Me.lblMaterialName.Text = "Material filename"
        '
        'txtMaterialFilename
        '
        Me.txtMaterialFilename.Location = New System.Drawing.Point(185, 44)
        Me.txtMaterialFilename.Name = "txtMaterialFilename"
        Me.txtMaterialFilename.Size = New System.Drawing.Size(214, 20)
        Me.txtMaterialFilename.TabIndex = 14
        '
        'btnMaterial
        '
        Me.btnMaterial.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMaterial.Location = New System.Drawing.Point(408, 42)
        Me.btnMaterial.Name = "btnMaterial"
        Me.btnMaterial.Size = New System.Drawing.Size(28, 23)
        Me.btnMaterial.TabIndex = 13
        Me.btnMaterial.Text = "..."
        Me.btnMaterial.UseVisualStyleBackColor = True
        '
        'rbExcel
        '
        Me.rbExcel.AutoSize = True
        Me.rbExcel.Location = New System.Drawing.Point(15, 45)
        Me.rbExcel.Name = "rbExcel"
        Me.rbExcel.Size = New System.Drawing.Size(70, 17)
        Me.rbExcel.TabIndex = 16
        Me.rbExcel.Text = "Excel File"
        Me.rbExcel.UseVisualStyleBackColor = True
        '
        'rbCSV
        '
        Me.rbCSV.AutoSize = True
        Me.rbCSV.Checked = True
        Me.rbCSV.Location = New System.Drawing.Point(15, 14)
        Me.rbCSV.Name = "rbCSV"
        Me.rbCSV.Size = New System.Drawing.Size(65, 17)
        Me.rbCSV.TabIndex = 17
        Me.rbCSV.TabStop = True
        Me.rbCSV.Text = "CSV File"
        Me.rbCSV.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 118)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "View Alignment"
        '
        'ComboBoxViewAlignment
        '
        Me.ComboBoxViewAlignment.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxViewAlignment.FormattingEnabled = True
        Me.ComboBoxViewAlignment.Location = New System.Drawing.Point(160, 115)
        Me.ComboBoxViewAlignment.Name = "ComboBoxViewAlignment"
        Me.ComboBoxViewAlignment.Size = New System.Drawing.Size(276, 21)
        Me.ComboBoxViewAlignment.TabIndex = 18
        '
        'cbGroup
        '
        Me.cbGroup.AutoSize = True
        Me.cbGroup.Checked = True
        Me.cbGroup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbGroup.Location = New System.Drawing.Point(18, 371)
        Me.cbGroup.Name = "cbGroup"
        Me.cbGroup.Size = New System.Drawing.Size(92, 17)
        Me.cbGroup.TabIndex = 20
        Me.cbGroup.Text = "Group objects"
        Me.cbGroup.UseVisualStyleBackColor = True
        '
        'frmMain1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(451, 448)
        Me.Controls.Add(Me.cbGroup)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ComboBoxViewAlignment)
        Me.Controls.Add(Me.rbCSV)
        Me.Controls.Add(Me.rbExcel)
        Me.Controls.Add(Me.lblMaterialName)
        Me.Controls.Add(Me.txtMaterialFilename)
        Me.Controls.Add(Me.btnMaterial)
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cbPlanGraphics)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.comboBoxSurface)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.comboBoxAlignment)
        Me.Controls.Add(Me.txtFilename)
        Me.Controls.Add(Me.btnBorehole)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmMain1"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnBorehole As System.Windows.Forms.Button
    Friend WithEvents txtFilename As System.Windows.Forms.TextBox
    Friend WithEvents comboBoxAlignment As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents comboBoxSurface As System.Windows.Forms.ComboBox
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents cbPlanGraphics As System.Windows.Forms.CheckBox
    Friend WithEvents cbSectionView As System.Windows.Forms.CheckBox
    Friend WithEvents txtDistanceBefore As System.Windows.Forms.TextBox
    Friend WithEvents txtDistanceAfter As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblAfter As System.Windows.Forms.Label
    Friend WithEvents lblBefore As System.Windows.Forms.Label
    Friend WithEvents lblFilename As System.Windows.Forms.Label
    Friend WithEvents rbDistance As System.Windows.Forms.RadioButton
    Friend WithEvents rbPercentage As System.Windows.Forms.RadioButton
    Friend WithEvents lblMaterialName As System.Windows.Forms.Label
    Friend WithEvents txtMaterialFilename As System.Windows.Forms.TextBox
    Friend WithEvents btnMaterial As System.Windows.Forms.Button
    Friend WithEvents rbExcel As System.Windows.Forms.RadioButton
    Friend WithEvents rbCSV As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxViewAlignment As System.Windows.Forms.ComboBox
    Friend WithEvents cbShowBoringInfo As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtHorizontalBoreScale As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TxtTextHeight As System.Windows.Forms.TextBox
    Friend WithEvents cbGroup As System.Windows.Forms.CheckBox
End Class
