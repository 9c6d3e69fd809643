''' <summary>
''' The small window that says what is being read while a workbook is read.
''' </summary>
Public Class frmStatus
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label

    Public Sub New()
        Label1 = New System.Windows.Forms.Label With {.AutoSize = True, .Location = New System.Drawing.Point(12, 12), .Name = "Label1"}
        Controls.Add(Label1)
        ClientSize = New System.Drawing.Size(420, 40)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Text = "Reading Borings"
    End Sub
End Class
