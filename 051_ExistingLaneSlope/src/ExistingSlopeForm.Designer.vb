<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExistingSlopeForm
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
        Me.ComboBoxSurfaces = New System.Windows.Forms.ComboBox()
        Me.ComboBoxAlignments = New System.Windows.Forms.ComboBox()
        Me.TextBoxLeftOffset = New System.Windows.Forms.TextBox()
        Me.TextBoxRightOffset = New System.Windows.Forms.TextBox()
        Me.RadioButtonDividedRoadway = New System.Windows.Forms.RadioButton()
        Me.RadioButtonUndividedRoadway = New System.Windows.Forms.RadioButton()
        Me.ButtonCreate = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextBoxInterval = New System.Windows.Forms.TextBox()
        Me.TextBoxBegStation = New System.Windows.Forms.TextBox()
        Me.TextBoxEndStation = New System.Windows.Forms.TextBox()
        Me.TextBoxEOPLayers = New System.Windows.Forms.TextBox()
        Me.ButtonSelectEOPEntity = New System.Windows.Forms.Button()
        Me.ButtonEOPClear = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBoxLaneLayers = New System.Windows.Forms.TextBox()
        Me.ButtonSelectLaneEntity = New System.Windows.Forms.Button()
        Me.ButtonLaneClear = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ButtonSelectEndStation = New System.Windows.Forms.Button()
        Me.ButtonSelectBegStation = New System.Windows.Forms.Button()
        Me.ButtonHelp = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComboBoxSurfaces
        '
        Me.ComboBoxSurfaces.FormattingEnabled = True
        Me.ComboBoxSurfaces.Location = New System.Drawing.Point(12, 31)
        Me.ComboBoxSurfaces.Name = "ComboBoxSurfaces"
        Me.ComboBoxSurfaces.Size = New System.Drawing.Size(271, 21)
        Me.ComboBoxSurfaces.TabIndex = 0
        '
        'ComboBoxAlignments
        '
        Me.ComboBoxAlignments.FormattingEnabled = True
        Me.ComboBoxAlignments.Location = New System.Drawing.Point(12, 74)
        Me.ComboBoxAlignments.Name = "ComboBoxAlignments"
        Me.ComboBoxAlignments.Size = New System.Drawing.Size(271, 21)
        Me.ComboBoxAlignments.TabIndex = 1
        '
        'TextBoxLeftOffset
        '
        Me.TextBoxLeftOffset.Location = New System.Drawing.Point(122, 166)
        Me.TextBoxLeftOffset.Name = "TextBoxLeftOffset"
        Me.TextBoxLeftOffset.Size = New System.Drawing.Size(100, 20)
        Me.TextBoxLeftOffset.TabIndex = 6
        Me.TextBoxLeftOffset.Text = "50.0"
        '
        'TextBoxRightOffset
        '
        Me.TextBoxRightOffset.Location = New System.Drawing.Point(122, 195)
        Me.TextBoxRightOffset.Name = "TextBoxRightOffset"
        Me.TextBoxRightOffset.Size = New System.Drawing.Size(100, 20)
        Me.TextBoxRightOffset.TabIndex = 7
        Me.TextBoxRightOffset.Text = "50.0"
        '
        'RadioButtonDividedRoadway
        '
        Me.RadioButtonDividedRoadway.AutoSize = True
        Me.RadioButtonDividedRoadway.Checked = True
        Me.RadioButtonDividedRoadway.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RadioButtonDividedRoadway.Location = New System.Drawing.Point(6, 20)
        Me.RadioButtonDividedRoadway.Name = "RadioButtonDividedRoadway"
        Me.RadioButtonDividedRoadway.Size = New System.Drawing.Size(109, 17)
        Me.RadioButtonDividedRoadway.TabIndex = 17
        Me.RadioButtonDividedRoadway.TabStop = True
        Me.RadioButtonDividedRoadway.Text = "Divided Roadway"
        Me.RadioButtonDividedRoadway.UseVisualStyleBackColor = True
        '
        'RadioButtonUndividedRoadway
        '
        Me.RadioButtonUndividedRoadway.AutoSize = True
        Me.RadioButtonUndividedRoadway.ForeColor = System.Drawing.SystemColors.ControlText
        Me.RadioButtonUndividedRoadway.Location = New System.Drawing.Point(6, 43)
        Me.RadioButtonUndividedRoadway.Name = "RadioButtonUndividedRoadway"
        Me.RadioButtonUndividedRoadway.Size = New System.Drawing.Size(121, 17)
        Me.RadioButtonUndividedRoadway.TabIndex = 18
        Me.RadioButtonUndividedRoadway.Text = "Undivided Roadway"
        Me.RadioButtonUndividedRoadway.UseVisualStyleBackColor = True
        '
        'ButtonCreate
        '
        Me.ButtonCreate.Location = New System.Drawing.Point(8, 525)
        Me.ButtonCreate.Name = "ButtonCreate"
        Me.ButtonCreate.Size = New System.Drawing.Size(122, 34)
        Me.ButtonCreate.TabIndex = 19
        Me.ButtonCreate.Text = "Create"
        Me.ButtonCreate.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 169)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(89, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Left Swath Offset"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 198)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(96, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Right Swath Offset"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Beginning Station"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 136)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(76, 13)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "Ending Station"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Surface"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Alignment"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 228)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(105, 13)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Sampling Increments"
        '
        'TextBoxInterval
        '
        Me.TextBoxInterval.Location = New System.Drawing.Point(122, 225)
        Me.TextBoxInterval.Name = "TextBoxInterval"
        Me.TextBoxInterval.Size = New System.Drawing.Size(100, 20)
        Me.TextBoxInterval.TabIndex = 8
        Me.TextBoxInterval.Text = "100.0"
        '
        'TextBoxBegStation
        '
        Me.TextBoxBegStation.Location = New System.Drawing.Point(122, 106)
        Me.TextBoxBegStation.Name = "TextBoxBegStation"
        Me.TextBoxBegStation.Size = New System.Drawing.Size(129, 20)
        Me.TextBoxBegStation.TabIndex = 2
        '
        'TextBoxEndStation
        '
        Me.TextBoxEndStation.Location = New System.Drawing.Point(122, 133)
        Me.TextBoxEndStation.Name = "TextBoxEndStation"
        Me.TextBoxEndStation.Size = New System.Drawing.Size(129, 20)
        Me.TextBoxEndStation.TabIndex = 4
        '
        'TextBoxEOPLayers
        '
        Me.TextBoxEOPLayers.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TextBoxEOPLayers.Location = New System.Drawing.Point(7, 36)
        Me.TextBoxEOPLayers.Multiline = True
        Me.TextBoxEOPLayers.Name = "TextBoxEOPLayers"
        Me.TextBoxEOPLayers.Size = New System.Drawing.Size(160, 56)
        Me.TextBoxEOPLayers.TabIndex = 10
        '
        'ButtonSelectEOPEntity
        '
        Me.ButtonSelectEOPEntity.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonSelectEOPEntity.Location = New System.Drawing.Point(173, 38)
        Me.ButtonSelectEOPEntity.Name = "ButtonSelectEOPEntity"
        Me.ButtonSelectEOPEntity.Size = New System.Drawing.Size(94, 23)
        Me.ButtonSelectEOPEntity.TabIndex = 11
        Me.ButtonSelectEOPEntity.Text = "Select by Entity"
        Me.ButtonSelectEOPEntity.UseVisualStyleBackColor = True
        '
        'ButtonEOPClear
        '
        Me.ButtonEOPClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonEOPClear.Location = New System.Drawing.Point(174, 68)
        Me.ButtonEOPClear.Name = "ButtonEOPClear"
        Me.ButtonEOPClear.Size = New System.Drawing.Size(93, 23)
        Me.ButtonEOPClear.TabIndex = 12
        Me.ButtonEOPClear.Text = "Clear All"
        Me.ButtonEOPClear.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(4, 19)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(169, 13)
        Me.Label8.TabIndex = 21
        Me.Label8.Text = "Edge of Pavement Layers to Scan"
        '
        'TextBoxLaneLayers
        '
        Me.TextBoxLaneLayers.ForeColor = System.Drawing.SystemColors.ControlText
        Me.TextBoxLaneLayers.Location = New System.Drawing.Point(7, 113)
        Me.TextBoxLaneLayers.Multiline = True
        Me.TextBoxLaneLayers.Name = "TextBoxLaneLayers"
        Me.TextBoxLaneLayers.Size = New System.Drawing.Size(160, 56)
        Me.TextBoxLaneLayers.TabIndex = 13
        '
        'ButtonSelectLaneEntity
        '
        Me.ButtonSelectLaneEntity.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonSelectLaneEntity.Location = New System.Drawing.Point(173, 112)
        Me.ButtonSelectLaneEntity.Name = "ButtonSelectLaneEntity"
        Me.ButtonSelectLaneEntity.Size = New System.Drawing.Size(94, 23)
        Me.ButtonSelectLaneEntity.TabIndex = 14
        Me.ButtonSelectLaneEntity.Text = "Select by Entity"
        Me.ButtonSelectLaneEntity.UseVisualStyleBackColor = True
        '
        'ButtonLaneClear
        '
        Me.ButtonLaneClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonLaneClear.Location = New System.Drawing.Point(174, 141)
        Me.ButtonLaneClear.Name = "ButtonLaneClear"
        Me.ButtonLaneClear.Size = New System.Drawing.Size(93, 23)
        Me.ButtonLaneClear.TabIndex = 15
        Me.ButtonLaneClear.Text = "Clear All"
        Me.ButtonLaneClear.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(4, 96)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(133, 13)
        Me.Label9.TabIndex = 25
        Me.Label9.Text = "Lane Lines Layers to Scan"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.TextBoxEOPLayers)
        Me.GroupBox1.Controls.Add(Me.ButtonLaneClear)
        Me.GroupBox1.Controls.Add(Me.ButtonSelectEOPEntity)
        Me.GroupBox1.Controls.Add(Me.ButtonSelectLaneEntity)
        Me.GroupBox1.Controls.Add(Me.ButtonEOPClear)
        Me.GroupBox1.Controls.Add(Me.TextBoxLaneLayers)
        Me.GroupBox1.Cursor = System.Windows.Forms.Cursors.Default
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.Highlight
        Me.GroupBox1.Location = New System.Drawing.Point(8, 254)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(275, 180)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Layers"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.RadioButtonDividedRoadway)
        Me.GroupBox2.Controls.Add(Me.RadioButtonUndividedRoadway)
        Me.GroupBox2.ForeColor = System.Drawing.SystemColors.Highlight
        Me.GroupBox2.Location = New System.Drawing.Point(8, 447)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(275, 72)
        Me.GroupBox2.TabIndex = 16
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Roadway Types"
        '
        'ButtonSelectEndStation
        '
        Me.ButtonSelectEndStation.Image = My.Resources.Resources.StationPick
        Me.ButtonSelectEndStation.Location = New System.Drawing.Point(257, 131)
        Me.ButtonSelectEndStation.Name = "ButtonSelectEndStation"
        Me.ButtonSelectEndStation.Size = New System.Drawing.Size(26, 23)
        Me.ButtonSelectEndStation.TabIndex = 5
        Me.ButtonSelectEndStation.UseVisualStyleBackColor = True
        '
        'ButtonSelectBegStation
        '
        Me.ButtonSelectBegStation.Image = My.Resources.Resources.StationPick
        Me.ButtonSelectBegStation.Location = New System.Drawing.Point(257, 104)
        Me.ButtonSelectBegStation.Name = "ButtonSelectBegStation"
        Me.ButtonSelectBegStation.Size = New System.Drawing.Size(26, 23)
        Me.ButtonSelectBegStation.TabIndex = 3
        Me.ButtonSelectBegStation.UseVisualStyleBackColor = True
        '
        'ButtonHelp
        '
        Me.ButtonHelp.Location = New System.Drawing.Point(161, 525)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(122, 34)
        Me.ButtonHelp.TabIndex = 20
        Me.ButtonHelp.Text = "Help"
        Me.ButtonHelp.UseVisualStyleBackColor = True
        '
        'ExistingSlopeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(290, 570)
        Me.Controls.Add(Me.ButtonHelp)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TextBoxEndStation)
        Me.Controls.Add(Me.TextBoxBegStation)
        Me.Controls.Add(Me.TextBoxInterval)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.ButtonSelectEndStation)
        Me.Controls.Add(Me.ButtonSelectBegStation)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.ButtonCreate)
        Me.Controls.Add(Me.TextBoxRightOffset)
        Me.Controls.Add(Me.TextBoxLeftOffset)
        Me.Controls.Add(Me.ComboBoxAlignments)
        Me.Controls.Add(Me.ComboBoxSurfaces)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(306, 609)
        Me.MinimumSize = New System.Drawing.Size(306, 609)
        Me.Name = "ExistingSlopeForm"
        Me.ShowIcon = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Existing Slope"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ComboBoxSurfaces As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxAlignments As System.Windows.Forms.ComboBox
    Friend WithEvents TextBoxLeftOffset As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxRightOffset As System.Windows.Forms.TextBox
    Friend WithEvents RadioButtonDividedRoadway As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonUndividedRoadway As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonCreate As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ButtonSelectBegStation As System.Windows.Forms.Button
    Friend WithEvents ButtonSelectEndStation As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TextBoxInterval As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxBegStation As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxEndStation As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxEOPLayers As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSelectEOPEntity As System.Windows.Forms.Button
    Friend WithEvents ButtonEOPClear As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLaneLayers As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSelectLaneEntity As System.Windows.Forms.Button
    Friend WithEvents ButtonLaneClear As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonHelp As System.Windows.Forms.Button
End Class
