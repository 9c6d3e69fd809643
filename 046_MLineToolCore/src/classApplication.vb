Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' What the window holds of the drawing: the entity picked to place the multi-line along, and temporary objects to erase
''' when the window is done with them.
''' </summary>
Public Class classApplication
    Public Property ExternalCollection As List(Of ObjectId)
    Public Property CurveEntity As Curve
End Class
