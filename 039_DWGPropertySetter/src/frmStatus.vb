''' <summary>
''' Status window of the DWGPropertySetter command: the file being processed and the running count.
''' </summary>
Public Class frmStatus
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblCount As System.Windows.Forms.Label

    Public Sub New()
        Me.txtFilename = New System.Windows.Forms.TextBox()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        Me.txtFilename.Location = New System.Drawing.Point(12, 12)
        Me.txtFilename.ReadOnly = True
        Me.txtFilename.Size = New System.Drawing.Size(460, 20)
        Me.lblCount.Location = New System.Drawing.Point(12, 42)
        Me.lblCount.Size = New System.Drawing.Size(460, 20)
        Me.ClientSize = New System.Drawing.Size(484, 74)
        Me.Controls.Add(Me.txtFilename)
        Me.Controls.Add(Me.lblCount)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DWG Property Setter - Status"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
