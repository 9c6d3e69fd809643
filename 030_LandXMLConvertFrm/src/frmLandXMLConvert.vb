Imports System.IO
Imports LandXMLNamespace

''' <summary>
''' The window of the converter: the input file, what the grouped LandXML and GEOPAK outputs hold, and the progress.
''' The outputs go beside the input file, as on the command line without output names.
''' </summary>
Public Class frmLandXMLConvert

    Private Sub ButtonBrowse_Click(sender As Object, e As EventArgs) Handles ButtonBrowse.Click
        Using dialog As New OpenFileDialog With {.Filter = "LandXML (*.xml)|*.xml|All files (*.*)|*.*"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then TextBoxInput.Text = dialog.FileName
        End Using
    End Sub

    Private Sub ButtonConvert_Click(sender As Object, e As EventArgs) Handles ButtonConvert.Click
        If Not File.Exists(TextBoxInput.Text) Then
            ToolStripStatusLabel1.Text = "Missing input file"
            Return
        End If
        Dim input As String = Path.GetFullPath(TextBoxInput.Text)
        Dim baseName As String = Path.Combine(Path.GetDirectoryName(input), Path.GetFileNameWithoutExtension(input))
        ToolStripProgressBar1.Value = 0
        ModConvert.Convert({input, baseName & ".srv", baseName & ".kcp", baseName & ".inp", baseName & "_log.txt", ""}, GroupBy.Feature, Me, True, False)
    End Sub

End Class
