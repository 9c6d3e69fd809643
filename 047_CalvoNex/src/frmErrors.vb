''' <summary>
''' Lists the errors found in the boring data (message and detail) and asks whether to place the borings anyway:
''' Yes places them, No stops.
''' </summary>
Public Class frmErrors
    Inherits System.Windows.Forms.Form

    Friend WithEvents dataGridErrors As System.Windows.Forms.DataGridView
    Friend WithEvents btnYes As System.Windows.Forms.Button
    Friend WithEvents btnNo As System.Windows.Forms.Button

    Public Sub New()
        dataGridErrors = New System.Windows.Forms.DataGridView With {.Name = "dataGridErrors", .Location = New System.Drawing.Point(12, 12),
            .Size = New System.Drawing.Size(560, 260), .AllowUserToAddRows = False, .ReadOnly = True}
        dataGridErrors.Columns.Add("ErrorMessage", "Error")
        dataGridErrors.Columns.Add("ErrorDetail", "Detail")
        dataGridErrors.Columns(0).Width = 300
        dataGridErrors.Columns(1).Width = 220
        btnYes = New System.Windows.Forms.Button With {.Name = "btnYes", .Text = "Yes", .DialogResult = System.Windows.Forms.DialogResult.Yes,
            .Location = New System.Drawing.Point(416, 284)}
        btnNo = New System.Windows.Forms.Button With {.Name = "btnNo", .Text = "No", .DialogResult = System.Windows.Forms.DialogResult.No,
            .Location = New System.Drawing.Point(497, 284)}
        Dim question As New System.Windows.Forms.Label With {.AutoSize = True, .Location = New System.Drawing.Point(12, 289),
            .Text = "Place the borings anyway?"}
        Controls.AddRange(New System.Windows.Forms.Control() {dataGridErrors, question, btnYes, btnNo})
        AcceptButton = btnYes
        CancelButton = btnNo
        ClientSize = New System.Drawing.Size(584, 320)
        Text = "Boring Data Errors"
    End Sub
End Class
