Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' Sets the elevation of one end of a pipe open for write, keeping the end's X and Y.
''' </summary>
Public Class PipeElevationModifer

    Public Shared WriteOnly Property startElevation(oPipe As Pipe) As Double
        Set(value As Double)
            oPipe.StartPoint = New Point3d(oPipe.StartPoint.X, oPipe.StartPoint.Y, value)
        End Set
    End Property

    Public Shared WriteOnly Property endElevation(oPipe As Pipe) As Double
        Set(value As Double)
            oPipe.EndPoint = New Point3d(oPipe.EndPoint.X, oPipe.EndPoint.Y, value)
        End Set
    End Property

    Private Sub New()
    End Sub
End Class
