<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class formMLine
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
        components = New ComponentModel.Container()
        DataGridView1 = New DataGridView()
        buttonAdd = New Button()
        buttonRemove = New Button()
        buttonSave = New Button()
        buttonDraw = New Button()
        buttonNew = New Button()
        buttonOpen = New Button()
        toolTips = New ToolTip(components)
        buttonSelectEntity = New Button()
        buttonRefreshAlignments = New Button()
        labelSelectedEntity = New Label()
        Label2 = New Label()
        comboBoxAssociateAlignment = New ComboBox()
        Label3 = New Label()
        Label4 = New Label()
        GroupBox1 = New GroupBox()
        CheckBoxEraseEntity = New CheckBox()
        TextBoxOffset = New TextBox()
        LabelOffset = New Label()
        GroupBox2 = New GroupBox()
        LabelOffsetBuffer = New Label()
        TextBoxEndPoint = New TextBox()
        TextBoxBeginPoint = New TextBox()
        ButtonSelectEndPoint = New Button()
        ButtonSelectBeginPoint = New Button()
        LabelEnd = New Label()
        LabelBegin = New Label()
        CType(DataGridView1, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox1.SuspendLayout()
        GroupBox2.SuspendLayout()
        SuspendLayout()
        ' 
        ' DataGridView1
        ' 
        DataGridView1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        DataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridView1.Location = New Point(16, 302)
        DataGridView1.Margin = New Padding(5, 3, 5, 3)
        DataGridView1.MultiSelect = False
        DataGridView1.Name = "DataGridView1"
        DataGridView1.Size = New Size(616, 230)
        DataGridView1.TabIndex = 14
        ' 
        ' buttonAdd
        ' 
        buttonAdd.Location = New Point(21, 269)
        buttonAdd.Margin = New Padding(5, 3, 5, 3)
        buttonAdd.Name = "buttonAdd"
        buttonAdd.Size = New Size(33, 27)
        buttonAdd.TabIndex = 9
        buttonAdd.Text = "+"
        toolTips.SetToolTip(buttonAdd, "Add a new subline to the multi-line pattern")
        buttonAdd.UseVisualStyleBackColor = True
        ' 
        ' buttonRemove
        ' 
        buttonRemove.Location = New Point(62, 269)
        buttonRemove.Margin = New Padding(5, 3, 5, 3)
        buttonRemove.Name = "buttonRemove"
        buttonRemove.Size = New Size(33, 27)
        buttonRemove.TabIndex = 10
        buttonRemove.Text = "-"
        toolTips.SetToolTip(buttonRemove, "Remove a subline from the multi-line pattern")
        buttonRemove.UseVisualStyleBackColor = True
        ' 
        ' buttonSave
        ' 
        buttonSave.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        buttonSave.Font = New Font("Verdana", 9F)
        buttonSave.Location = New Point(431, 267)
        buttonSave.Margin = New Padding(5, 3, 5, 3)
        buttonSave.Name = "buttonSave"
        buttonSave.Size = New Size(101, 27)
        buttonSave.TabIndex = 12
        buttonSave.Text = "Save"
        toolTips.SetToolTip(buttonSave, "Save the current multi-line pattern")
        buttonSave.UseVisualStyleBackColor = True
        ' 
        ' buttonDraw
        ' 
        buttonDraw.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        buttonDraw.Font = New Font("Verdana", 9F)
        buttonDraw.Location = New Point(224, 541)
        buttonDraw.Margin = New Padding(5, 3, 5, 3)
        buttonDraw.Name = "buttonDraw"
        buttonDraw.Size = New Size(199, 49)
        buttonDraw.TabIndex = 15
        buttonDraw.Text = "Draw Multi-Line"
        toolTips.SetToolTip(buttonDraw, "Draw the multi-line pattern")
        buttonDraw.UseVisualStyleBackColor = True
        ' 
        ' buttonNew
        ' 
        buttonNew.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        buttonNew.Font = New Font("Verdana", 9F)
        buttonNew.ForeColor = SystemColors.ControlText
        buttonNew.Location = New Point(326, 267)
        buttonNew.Margin = New Padding(5, 3, 5, 3)
        buttonNew.Name = "buttonNew"
        buttonNew.Size = New Size(101, 27)
        buttonNew.TabIndex = 11
        buttonNew.Text = "New"
        toolTips.SetToolTip(buttonNew, "Create a new multi-line pattern")
        buttonNew.UseVisualStyleBackColor = True
        ' 
        ' buttonOpen
        ' 
        buttonOpen.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        buttonOpen.Font = New Font("Verdana", 9F)
        buttonOpen.Location = New Point(536, 267)
        buttonOpen.Margin = New Padding(5, 3, 5, 3)
        buttonOpen.Name = "buttonOpen"
        buttonOpen.Size = New Size(101, 27)
        buttonOpen.TabIndex = 13
        buttonOpen.Text = "Open"
        toolTips.SetToolTip(buttonOpen, "Open a multi-line pattern")
        buttonOpen.UseVisualStyleBackColor = True
        ' 
        ' buttonSelectEntity
        ' 
        buttonSelectEntity.Image = My.Resources.Resources.SelectEntity
        buttonSelectEntity.Location = New Point(11, 43)
        buttonSelectEntity.Margin = New Padding(5, 3, 5, 3)
        buttonSelectEntity.Name = "buttonSelectEntity"
        buttonSelectEntity.Size = New Size(33, 27)
        buttonSelectEntity.TabIndex = 0
        buttonSelectEntity.Text = "..."
        toolTips.SetToolTip(buttonSelectEntity, "Select a entity to use to place the multi-line pattern")
        buttonSelectEntity.UseVisualStyleBackColor = True
        ' 
        ' buttonRefreshAlignments
        ' 
        buttonRefreshAlignments.Image = My.Resources.Resources.Refresh
        buttonRefreshAlignments.Location = New Point(21, 234)
        buttonRefreshAlignments.Margin = New Padding(5, 3, 5, 3)
        buttonRefreshAlignments.Name = "buttonRefreshAlignments"
        buttonRefreshAlignments.Size = New Size(33, 27)
        buttonRefreshAlignments.TabIndex = 7
        buttonRefreshAlignments.Text = "..."
        toolTips.SetToolTip(buttonRefreshAlignments, "Refresh the list of alignments from the current drawing")
        buttonRefreshAlignments.UseVisualStyleBackColor = True
        ' 
        ' labelSelectedEntity
        ' 
        labelSelectedEntity.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        labelSelectedEntity.BorderStyle = BorderStyle.FixedSingle
        labelSelectedEntity.ForeColor = SystemColors.WindowText
        labelSelectedEntity.Location = New Point(54, 45)
        labelSelectedEntity.Margin = New Padding(5, 0, 5, 0)
        labelSelectedEntity.Name = "labelSelectedEntity"
        labelSelectedEntity.Size = New Size(201, 24)
        labelSelectedEntity.TabIndex = 12
        labelSelectedEntity.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Font = New Font("Verdana", 9F, FontStyle.Bold)
        Label2.ForeColor = SystemColors.ControlText
        Label2.Location = New Point(16, 215)
        Label2.Margin = New Padding(5, 0, 5, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(140, 14)
        Label2.TabIndex = 13
        Label2.Text = "Associate Alignment"
        ' 
        ' comboBoxAssociateAlignment
        ' 
        comboBoxAssociateAlignment.Font = New Font("Verdana", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        comboBoxAssociateAlignment.FormattingEnabled = True
        comboBoxAssociateAlignment.Location = New Point(62, 237)
        comboBoxAssociateAlignment.Margin = New Padding(5, 3, 5, 3)
        comboBoxAssociateAlignment.Name = "comboBoxAssociateAlignment"
        comboBoxAssociateAlignment.Size = New Size(243, 22)
        comboBoxAssociateAlignment.TabIndex = 8
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Font = New Font("Verdana", 9F, FontStyle.Italic)
        Label3.ForeColor = SystemColors.ControlText
        Label3.Location = New Point(166, 215)
        Label3.Margin = New Padding(5, 0, 5, 0)
        Label3.Name = "Label3"
        Label3.Size = New Size(136, 14)
        Label3.TabIndex = 16
        Label3.Text = "(for Quantity Takeoff)"
        Label3.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Font = New Font("Verdana", 9F, FontStyle.Bold)
        Label4.ForeColor = SystemColors.ControlText
        Label4.Location = New Point(8, 23)
        Label4.Margin = New Padding(5, 0, 5, 0)
        Label4.Name = "Label4"
        Label4.Size = New Size(217, 14)
        Label4.TabIndex = 17
        Label4.Text = "Select Entity to Place Multi-Line"
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        GroupBox1.Controls.Add(CheckBoxEraseEntity)
        GroupBox1.Controls.Add(Label4)
        GroupBox1.Controls.Add(labelSelectedEntity)
        GroupBox1.Controls.Add(buttonSelectEntity)
        GroupBox1.Font = New Font("Verdana", 9F)
        GroupBox1.ForeColor = SystemColors.HotTrack
        GroupBox1.Location = New Point(16, 13)
        GroupBox1.Margin = New Padding(5, 3, 5, 3)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Padding = New Padding(5, 3, 5, 3)
        GroupBox1.Size = New Size(616, 87)
        GroupBox1.TabIndex = 14
        GroupBox1.TabStop = False
        GroupBox1.Text = "Entity Used for Placement"
        ' 
        ' CheckBoxEraseEntity
        ' 
        CheckBoxEraseEntity.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        CheckBoxEraseEntity.AutoSize = True
        CheckBoxEraseEntity.Enabled = False
        CheckBoxEraseEntity.Font = New Font("Verdana", 9F, FontStyle.Bold)
        CheckBoxEraseEntity.ForeColor = SystemColors.ControlText
        CheckBoxEraseEntity.Location = New Point(437, 45)
        CheckBoxEraseEntity.Margin = New Padding(5, 3, 5, 3)
        CheckBoxEraseEntity.Name = "CheckBoxEraseEntity"
        CheckBoxEraseEntity.Size = New Size(161, 18)
        CheckBoxEraseEntity.TabIndex = 1
        CheckBoxEraseEntity.Text = "Erase existing entity"
        CheckBoxEraseEntity.UseVisualStyleBackColor = True
        ' 
        ' TextBoxOffset
        ' 
        TextBoxOffset.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        TextBoxOffset.BorderStyle = BorderStyle.FixedSingle
        TextBoxOffset.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Italic, GraphicsUnit.Point, CByte(0))
        TextBoxOffset.Location = New Point(413, 49)
        TextBoxOffset.Margin = New Padding(5, 3, 5, 3)
        TextBoxOffset.Name = "TextBoxOffset"
        TextBoxOffset.Size = New Size(193, 20)
        TextBoxOffset.TabIndex = 6
        TextBoxOffset.Text = "0.00"
        TextBoxOffset.TextAlign = HorizontalAlignment.Center
        ' 
        ' LabelOffset
        ' 
        LabelOffset.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        LabelOffset.AutoSize = True
        LabelOffset.Font = New Font("Verdana", 9F, FontStyle.Bold)
        LabelOffset.ForeColor = SystemColors.ControlText
        LabelOffset.Location = New Point(413, 30)
        LabelOffset.Margin = New Padding(5, 0, 5, 0)
        LabelOffset.Name = "LabelOffset"
        LabelOffset.Size = New Size(125, 14)
        LabelOffset.TabIndex = 18
        LabelOffset.Text = "Offset from Entity"
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        GroupBox2.Controls.Add(LabelOffsetBuffer)
        GroupBox2.Controls.Add(TextBoxEndPoint)
        GroupBox2.Controls.Add(TextBoxBeginPoint)
        GroupBox2.Controls.Add(ButtonSelectEndPoint)
        GroupBox2.Controls.Add(TextBoxOffset)
        GroupBox2.Controls.Add(ButtonSelectBeginPoint)
        GroupBox2.Controls.Add(LabelOffset)
        GroupBox2.Controls.Add(LabelEnd)
        GroupBox2.Controls.Add(LabelBegin)
        GroupBox2.Font = New Font("Verdana", 9F)
        GroupBox2.ForeColor = SystemColors.HotTrack
        GroupBox2.Location = New Point(16, 106)
        GroupBox2.Margin = New Padding(5, 3, 5, 3)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Padding = New Padding(5, 3, 5, 3)
        GroupBox2.Size = New Size(616, 105)
        GroupBox2.TabIndex = 17
        GroupBox2.TabStop = False
        GroupBox2.Text = "Multi-Line Placement Range"
        ' 
        ' LabelOffsetBuffer
        ' 
        LabelOffsetBuffer.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        LabelOffsetBuffer.AutoSize = True
        LabelOffsetBuffer.Font = New Font("Verdana", 9F, FontStyle.Italic)
        LabelOffsetBuffer.ForeColor = SystemColors.ControlText
        LabelOffsetBuffer.Location = New Point(549, 29)
        LabelOffsetBuffer.Margin = New Padding(5, 0, 5, 0)
        LabelOffsetBuffer.Name = "LabelOffsetBuffer"
        LabelOffsetBuffer.Size = New Size(53, 14)
        LabelOffsetBuffer.TabIndex = 19
        LabelOffsetBuffer.Text = "(Buffer)"
        ' 
        ' TextBoxEndPoint
        ' 
        TextBoxEndPoint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TextBoxEndPoint.Location = New Point(62, 64)
        TextBoxEndPoint.Margin = New Padding(5, 3, 5, 3)
        TextBoxEndPoint.Name = "TextBoxEndPoint"
        TextBoxEndPoint.Size = New Size(191, 22)
        TextBoxEndPoint.TabIndex = 4
        ' 
        ' TextBoxBeginPoint
        ' 
        TextBoxBeginPoint.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TextBoxBeginPoint.Location = New Point(62, 29)
        TextBoxBeginPoint.Margin = New Padding(5, 3, 5, 3)
        TextBoxBeginPoint.Name = "TextBoxBeginPoint"
        TextBoxBeginPoint.Size = New Size(191, 22)
        TextBoxBeginPoint.TabIndex = 2
        ' 
        ' ButtonSelectEndPoint
        ' 
        ButtonSelectEndPoint.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ButtonSelectEndPoint.ForeColor = SystemColors.ControlText
        ButtonSelectEndPoint.Image = My.Resources.Resources.PickStation
        ButtonSelectEndPoint.Location = New Point(263, 63)
        ButtonSelectEndPoint.Margin = New Padding(5, 3, 5, 3)
        ButtonSelectEndPoint.Name = "ButtonSelectEndPoint"
        ButtonSelectEndPoint.Size = New Size(32, 27)
        ButtonSelectEndPoint.TabIndex = 5
        ButtonSelectEndPoint.UseVisualStyleBackColor = True
        ' 
        ' ButtonSelectBeginPoint
        ' 
        ButtonSelectBeginPoint.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ButtonSelectBeginPoint.ForeColor = SystemColors.ControlText
        ButtonSelectBeginPoint.Image = My.Resources.Resources.PickStation
        ButtonSelectBeginPoint.Location = New Point(263, 27)
        ButtonSelectBeginPoint.Margin = New Padding(5, 3, 5, 3)
        ButtonSelectBeginPoint.Name = "ButtonSelectBeginPoint"
        ButtonSelectBeginPoint.Size = New Size(32, 27)
        ButtonSelectBeginPoint.TabIndex = 3
        ButtonSelectBeginPoint.UseVisualStyleBackColor = True
        ' 
        ' LabelEnd
        ' 
        LabelEnd.AutoSize = True
        LabelEnd.Font = New Font("Verdana", 9F, FontStyle.Bold)
        LabelEnd.ForeColor = SystemColors.ControlText
        LabelEnd.Location = New Point(8, 68)
        LabelEnd.Margin = New Padding(5, 0, 5, 0)
        LabelEnd.Name = "LabelEnd"
        LabelEnd.Size = New Size(31, 14)
        LabelEnd.TabIndex = 1
        LabelEnd.Text = "End"
        ' 
        ' LabelBegin
        ' 
        LabelBegin.AutoSize = True
        LabelBegin.Font = New Font("Verdana", 9F, FontStyle.Bold)
        LabelBegin.ForeColor = SystemColors.ControlText
        LabelBegin.Location = New Point(8, 31)
        LabelBegin.Margin = New Padding(5, 0, 5, 0)
        LabelBegin.Name = "LabelBegin"
        LabelBegin.Size = New Size(44, 14)
        LabelBegin.TabIndex = 0
        LabelBegin.Text = "Begin"
        ' 
        ' formMLine
        ' 
        AutoScaleDimensions = New SizeF(8F, 14F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(646, 603)
        Controls.Add(GroupBox2)
        Controls.Add(GroupBox1)
        Controls.Add(Label3)
        Controls.Add(buttonOpen)
        Controls.Add(buttonRefreshAlignments)
        Controls.Add(buttonNew)
        Controls.Add(comboBoxAssociateAlignment)
        Controls.Add(buttonDraw)
        Controls.Add(Label2)
        Controls.Add(buttonSave)
        Controls.Add(buttonRemove)
        Controls.Add(buttonAdd)
        Controls.Add(DataGridView1)
        Font = New Font("Verdana", 9F, FontStyle.Bold)
        Margin = New Padding(5, 3, 5, 3)
        MinimumSize = New Size(662, 406)
        Name = "formMLine"
        ShowIcon = False
        Text = "PELTELIN Multi-Line"
        CType(DataGridView1, ComponentModel.ISupportInitialize).EndInit()
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents buttonAdd As Button
    Friend WithEvents buttonRemove As Button
    Friend WithEvents buttonSave As Button
    Friend WithEvents buttonDraw As Button
    Friend WithEvents buttonNew As Button
    Friend WithEvents buttonOpen As Button
    Friend WithEvents toolTips As ToolTip
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents buttonRefreshAlignments As Button
    Friend WithEvents comboBoxAssociateAlignment As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents labelSelectedEntity As Label
    Friend WithEvents buttonSelectEntity As Button
    Friend WithEvents TextBoxOffset As TextBox
    Friend WithEvents LabelOffset As Label
    Friend WithEvents CheckBoxEraseEntity As CheckBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents ButtonSelectEndPoint As Button
    Friend WithEvents ButtonSelectBeginPoint As Button
    Friend WithEvents LabelEnd As Label
    Friend WithEvents LabelBegin As Label
    Friend WithEvents TextBoxBeginPoint As TextBox
    Friend WithEvents TextBoxEndPoint As TextBox
    Friend WithEvents LabelOffsetBuffer As Label
End Class
