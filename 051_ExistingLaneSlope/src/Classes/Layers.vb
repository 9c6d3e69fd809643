' Loads the layer table records of the active drawing into a public list as soon as the object is
' built. GetLayers builds a new list on every call, so the list reflects the layer table as it
' stood at the last call.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Classes
    Public Class Layers
        Public LayersList As List(Of LayerTableRecord)

        Public Sub New()
            GetLayers()
        End Sub

        Public Sub GetLayers()
            Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim lyrTbl As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
                LayersList = New List(Of LayerTableRecord)
                For Each lyrID As ObjectId In lyrTbl
                    Dim lyrTblRcd As LayerTableRecord = tr.GetObject(lyrID, OpenMode.ForRead, False)
                    If Not LayersList.Contains(lyrTblRcd) Then
                        LayersList.Add(lyrTblRcd)
                    End If
                Next
            End Using
        End Sub
    End Class
End Namespace
