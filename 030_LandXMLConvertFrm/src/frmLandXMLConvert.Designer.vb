<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLandXMLConvert
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.LabelInput = New System.Windows.Forms.Label()
        Me.TextBoxInput = New System.Windows.Forms.TextBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.CheckBoxXMLPoints = New System.Windows.Forms.CheckBox()
        Me.CheckBoxXMLChains = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRemoveSurveyMetadata = New System.Windows.Forms.CheckBox()
        Me.CheckBoxINPPoints = New System.Windows.Forms.CheckBox()
        Me.CheckBoxINPChains = New System.Windows.Forms.CheckBox()
        Me.ButtonConvert = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        Me.LabelInput.AutoSize = True
        Me.LabelInput.Location = New System.Drawing.Point(12, 15)
        Me.LabelInput.Text = "LandXML input file:"
        Me.TextBoxInput.Location = New System.Drawing.Point(12, 35)
        Me.TextBoxInput.Size = New System.Drawing.Size(380, 20)
        Me.ButtonBrowse.Location = New System.Drawing.Point(398, 33)
        Me.ButtonBrowse.Size = New System.Drawing.Size(30, 23)
        Me.ButtonBrowse.Text = "..."
        Me.CheckBoxXMLPoints.AutoSize = True
        Me.CheckBoxXMLPoints.Checked = True
        Me.CheckBoxXMLPoints.Location = New System.Drawing.Point(12, 70)
        Me.CheckBoxXMLPoints.Text = "Grouped LandXML: points"
        Me.CheckBoxXMLChains.AutoSize = True
        Me.CheckBoxXMLChains.Checked = True
        Me.CheckBoxXMLChains.Location = New System.Drawing.Point(12, 95)
        Me.CheckBoxXMLChains.Text = "Grouped LandXML: chains"
        Me.CheckBoxRemoveSurveyMetadata.AutoSize = True
        Me.CheckBoxRemoveSurveyMetadata.Location = New System.Drawing.Point(12, 120)
        Me.CheckBoxRemoveSurveyMetadata.Text = "Grouped LandXML: remove survey metadata"
        Me.CheckBoxINPPoints.AutoSize = True
        Me.CheckBoxINPPoints.Checked = True
        Me.CheckBoxINPPoints.Location = New System.Drawing.Point(250, 70)
        Me.CheckBoxINPPoints.Text = "GEOPAK INP: points"
        Me.CheckBoxINPChains.AutoSize = True
        Me.CheckBoxINPChains.Checked = True
        Me.CheckBoxINPChains.Location = New System.Drawing.Point(250, 95)
        Me.CheckBoxINPChains.Text = "GEOPAK INP: chains"
        Me.ButtonConvert.Location = New System.Drawing.Point(338, 150)
        Me.ButtonConvert.Size = New System.Drawing.Size(90, 25)
        Me.ButtonConvert.Text = "Convert"
        ' Convert takes five steps
        Me.ToolStripProgressBar1.Maximum = 5
        Me.ToolStripProgressBar1.Step = 1
        Me.ToolStripStatusLabel1.Text = "Ready"
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripProgressBar1, Me.ToolStripStatusLabel1})
        Me.ClientSize = New System.Drawing.Size(440, 210)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LabelInput, Me.TextBoxInput, Me.ButtonBrowse, Me.CheckBoxXMLPoints,
            Me.CheckBoxXMLChains, Me.CheckBoxRemoveSurveyMetadata, Me.CheckBoxINPPoints, Me.CheckBoxINPChains, Me.ButtonConvert, Me.StatusStrip1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Text = "LandXML Convert"
        Me.StatusStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend WithEvents LabelInput As System.Windows.Forms.Label
    Friend WithEvents TextBoxInput As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents CheckBoxXMLPoints As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxXMLChains As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRemoveSurveyMetadata As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxINPPoints As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxINPChains As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonConvert As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
End Class
