' Gathers every surface in the active Civil 3D drawing into a typed collection, the same way
' Alignments does for alignments. GetSurfaces reads the surface ids from the active civil
' document, opens each one for read and appends it through Add. The other members cast between the
' Surface type and CollectionBase's untyped list.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.Civil.DatabaseServices

Namespace Classes
    Public Class Surfaces
        Inherits CollectionBase

        ''' <summary>
        ''' Appends without clearing, so each further call adds every surface again.
        ''' </summary>
        Public Sub GetSurfaces()
            Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
            Dim surfIds As ObjectIdCollection = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetSurfaceIds
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                For Each surfId As ObjectId In surfIds
                    Dim surface As Autodesk.Civil.DatabaseServices.Surface = surfId.Open(OpenMode.ForRead)
                    Add(surface)
                Next
            End Using ' tr is disposed
        End Sub

        ''' <summary>
        ''' An index outside 0 to Count - 1 raises an ArgumentOutOfRangeException from the
        ''' underlying list.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As Autodesk.Civil.DatabaseServices.Surface
            Get
                Return CType(List.Item(index), Autodesk.Civil.DatabaseServices.Surface)
            End Get
            Set(ByVal value As Autodesk.Civil.DatabaseServices.Surface)
                List.Item(index) = value
            End Set
        End Property

        Public Function Add(ByVal value As Autodesk.Civil.DatabaseServices.Surface) As Integer
            Return (List.Add(value))
        End Function

        Public Sub Remove(ByVal value As Autodesk.Civil.DatabaseServices.Surface)
            List.Remove(value)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal value As Autodesk.Civil.DatabaseServices.Surface)
            List.Insert(index, value)
        End Sub

        Public Function Contains(ByVal value As Autodesk.Civil.DatabaseServices.Surface) As Boolean
            Return (List.Contains(value))
        End Function

        ''' <summary>
        ''' Returns -1 when the surface is not held.
        ''' </summary>
        Public Function IndexOf(ByVal value As Autodesk.Civil.DatabaseServices.Surface) As Integer
            Return (List.IndexOf(value))
        End Function

    End Class
End Namespace
