' Carries the picked object, its display text and the replacement flag.
Imports Autodesk.AutoCAD.DatabaseServices
Public Class SelectedEntity
    Public Property Message As String
    Public Property SelectedObject As DBObject
    Public Property Remove As Boolean
End Class
