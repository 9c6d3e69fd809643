''' <summary>
''' Dialog for one sub-line of the pattern: New() adds a sub-line to formMLine.MLine on OK, New(subLine) edits that one.
''' The offset takes feet and inches too (12'6").
''' </summary>
Public Class formSubLine
    Inherits System.Windows.Forms.Form

    Private ReadOnly subLine As classSubLine
    Friend WithEvents TextBoxName As New TextBox
    Friend WithEvents TextBoxPayItemId As New TextBox
    Friend WithEvents TextBoxPayItemDescription As New TextBox
    Friend WithEvents TextBoxLayer As New TextBox
    Friend WithEvents TextBoxOffset As New TextBox With {.Text = "0.00"}
    Friend WithEvents ButtonOK As New Button With {.Text = "OK"}
    Friend WithEvents ButtonCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(subLine As classSubLine)
        Me.subLine = subLine
        Text = If(subLine Is Nothing, "Add Sub-Line", "Edit Sub-Line")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 200)
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        Dim row As Integer = 0
        For Each field In {("Name", TextBoxName), ("Pay Item Id", TextBoxPayItemId), ("Description", TextBoxPayItemDescription),
                           ("Layer", TextBoxLayer), ("Offset", TextBoxOffset)}
            Controls.Add(New Label With {.Text = field.Item1, .Location = New Point(12, 15 + row * 28), .Size = New Size(90, 20)})
            field.Item2.Location = New Point(105, 12 + row * 28)
            field.Item2.Size = New Size(240, 20)
            Controls.Add(field.Item2)
            row += 1
        Next
        ButtonOK.Location = New Point(189, 160)
        ButtonCancel.Location = New Point(270, 160)
        Controls.AddRange({ButtonOK, ButtonCancel})
        If subLine IsNot Nothing Then
            TextBoxName.Text = subLine.Name
            TextBoxPayItemId.Text = subLine.PayItemId
            TextBoxPayItemDescription.Text = subLine.PayItemDescription
            TextBoxLayer.Text = subLine.Layer
            TextBoxOffset.Text = subLine.Offset.ToString("0.00")
        End If
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Dim offset As Double
        Try
            offset = Double.Parse(classUtiles.ConvertFeetAndInchesToDecimalFeet(TextBoxOffset.Text), Globalization.CultureInfo.InvariantCulture)
        Catch ex As FormatException
            MessageBox.Show("The offset must be a distance, e.g. 12.5 or 12'6"".", "Sub-Line")
            Return
        End Try
        Dim line As classSubLine = If(subLine, New classSubLine)
        line.Name = TextBoxName.Text
        line.PayItemId = TextBoxPayItemId.Text
        line.PayItemDescription = TextBoxPayItemDescription.Text
        line.Layer = TextBoxLayer.Text
        line.Offset = offset
        If subLine Is Nothing Then formMLine.MLine.SubLines.Add(line)
        DialogResult = DialogResult.OK
    End Sub
End Class
