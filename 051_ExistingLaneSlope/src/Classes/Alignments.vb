' Gathers every alignment in the active Civil 3D drawing into a typed collection and offers
' strongly typed list operations over it. GetAlignments reads the alignment ids from the active
' civil document, opens each one for read and appends it through Add. The other members cast
' between the Alignment type and the untyped list that CollectionBase keeps.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.Civil.DatabaseServices

Namespace Classes
    Public Class Alignments
        Inherits CollectionBase

        ''' <summary>
        ''' Each call appends to whatever is already held and clears nothing first, so calling it
        ''' twice lists every alignment twice.
        ''' </summary>
        Public Sub GetAlignments()
            Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
            Dim alnIds As ObjectIdCollection = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetAlignmentIds
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                For Each alnId As ObjectId In alnIds
                    Dim align As Autodesk.Civil.DatabaseServices.Alignment = alnId.Open(OpenMode.ForRead)
                    Add(align)
                Next
            End Using ' tr is disposed
        End Sub

        Default Public Property Item(ByVal index As Integer) As Autodesk.Civil.DatabaseServices.Alignment
            Get
                Return CType(List.Item(index), Autodesk.Civil.DatabaseServices.Alignment)
            End Get
            Set(ByVal value As Autodesk.Civil.DatabaseServices.Alignment)
                List.Item(index) = value
            End Set
        End Property

        Public Function Add(ByVal value As Autodesk.Civil.DatabaseServices.Alignment) As Integer
            Return (List.Add(value))
        End Function

        ''' <summary>
        ''' CollectionBase raises an ArgumentException when the value is not in the list.
        ''' </summary>
        Public Sub Remove(ByVal value As Autodesk.Civil.DatabaseServices.Alignment)
            List.Remove(value)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal value As Autodesk.Civil.DatabaseServices.Alignment)
            List.Insert(index, value)
        End Sub

        Public Function Contains(ByVal value As Autodesk.Civil.DatabaseServices.Alignment) As Boolean
            Return (List.Contains(value))
        End Function

        Public Function IndexOf(ByVal value As Autodesk.Civil.DatabaseServices.Alignment) As Integer
            Return (List.IndexOf(value))
        End Function

    End Class

End Namespace
