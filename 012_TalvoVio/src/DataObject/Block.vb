Imports Autodesk.AutoCAD.DatabaseServices

Namespace DataObject
    ''' <summary>
    ''' A user block found in a drawing file, with its preview and its extents at the origin.
    ''' </summary>
    Public Class Block
        Public Property Name As String
        Public Property FilePath As String
        Public Property PreviewIcon As System.Drawing.Bitmap
        Public Property BlockExtents As Extents3d

        Public Sub New(ByVal name As String, ByVal filePath As String, ByVal previewIcon As System.Drawing.Bitmap)
            Me.Name = name
            Me.FilePath = filePath
            Me.PreviewIcon = previewIcon
        End Sub
    End Class
End Namespace
