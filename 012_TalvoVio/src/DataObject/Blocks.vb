' Collects the named block definitions of a drawing file as a typed list of Block objects.
' GetBlocks reads the file into a side database that has no open document and walks its block
' table. It keeps each definition that is neither anonymous nor a layout, and measures it through
' a temporary reference at the origin.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace DataObject
Public Class Blocks
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As Block
        Get
            Return CType(List(index), Block)
        End Get
        Set(ByVal value As Block)
            List(index) = value
        End Set
    End Property

    Public Function Add(ByVal value As Block) As Integer
        Return List.Add(value)
    End Function

    Public Sub Remove(ByVal value As Block)
        List.Remove(value)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal value As Block)
        List.Insert(index, value)
    End Sub

    Public Function Contains(ByVal value As Block) As Boolean
        Return List.Contains(value)
    End Function

    Public Function IndexOf(ByVal value As Block) As Integer
        Return List.IndexOf(value)
    End Function

    ''' <summary>
    ''' Adds to this collection and returns it, so calling it on a filled instance appends rather
    ''' than replaces. Any failure is rethrown with a generic message and no inner exception.
    ''' </summary>
    Public Function GetBlocks(ByVal filePath As String) As Blocks
        Dim db As New Database(False, True)
        Dim tm As TransactionManager = Nothing
        Try
            db.ReadDwgFile(filePath, IO.FileShare.Read, True, "")
            tm = db.TransactionManager
            Using tm.StartTransaction
                Dim bt As BlockTable = tm.GetObject(db.BlockTableId, OpenMode.ForRead, False)
                For Each id As ObjectId In bt
                    Using btr As BlockTableRecord = tm.GetObject(id, OpenMode.ForRead, False)
                        ' The reference is never added to a database; its Bounds give the
                        ' definition's extents as placed at the origin with default scale and
                        ' rotation.
                        Using br As BlockReference = New BlockReference(New Point3d(0, 0, 0), btr.Id)
                            If Not btr.IsAnonymous And Not btr.IsLayout Then
                                If Not List.Contains(btr.Name.Trim().ToLower()) Then
                                    Dim block As Block = New Block(btr.Name, filePath, btr.PreviewIcon)
                                    ' Bounds is Nothing for definitions without measurable
                                    ' geometry, and those blocks keep BlockExtents unset.
                                    If br.Bounds IsNot Nothing Then
                                        block.BlockExtents = CType(br.Bounds, Extents3d)
                                    End If

                                    Add(block)
                                End If
                            End If
                        End Using
                    End Using
                Next
            End Using
            Return Me

        Catch ex As Exception
            Throw New Exception("Error retrieving blocks.")
        Finally
            ' Closes the side database whether reading succeeded or failed.
            db.Dispose()
        End Try
    End Function
End Class
End Namespace
