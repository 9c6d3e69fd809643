Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' A multi-line pattern: sub-lines drawn parallel to a picked entity between a begin and an end point on it. Patterns are
''' saved as XML files (*.mlp).
''' </summary>
Public Class classMLine
    Public Property Name As String
    Public Property SubLines As New List(Of classSubLine)
    Public Property ActualStartingPoint As Point3d
    Public Property ActualEndingPoint As Point3d

    Public Sub New(name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' Asks for a line, arc, polyline or alignment, highlights it and keeps it in formMLine.AppVars.CurveEntity (and an
    ''' alignment in formMLine.selAlignment). Returns its description, or "" when nothing was picked.
    ''' </summary>
    Public Function SelectEntity() As String
        Dim doc = AcApp.DocumentManager.MdiActiveDocument
        Dim options As New PromptEntityOptions(vbLf & "Select entity to place the multi-line along: ")
        options.SetRejectMessage(vbLf & "Select a line, arc, polyline or alignment.")
        options.AddAllowedClass(GetType(Curve), False)
        Dim result As PromptEntityResult = doc.Editor.GetEntity(options)
        formMLine.selAlignment = Nothing
        If result.Status <> PromptStatus.OK Then Return String.Empty
        Using tr As Transaction = doc.TransactionManager.StartTransaction()
            Dim curve = DirectCast(tr.GetObject(result.ObjectId, OpenMode.ForRead), Curve)
            curve.Highlight()
            formMLine.AppVars.CurveEntity = curve
            tr.Commit()
            If TypeOf curve Is Alignment Then
                formMLine.selAlignment = DirectCast(curve, Alignment)
                Return "Alignment " & formMLine.selAlignment.Name
            End If
            Return curve.GetType().Name & " " & curve.Handle.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Draws each sub-line: the picked entity offset by the sub-line's offset, the buffer added on the sub-line's own side,
    ''' from the begin to the end point, on the sub-line's layer (made when missing).
    ''' </summary>
    Public Sub Draw(offset As Double)
        Dim curve As Curve = formMLine.AppVars.CurveEntity
        If curve Is Nothing Then Throw New InvalidOperationException("Select the entity to place the multi-line along first.")
        Dim doc = AcApp.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using doclock = doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim space = DirectCast(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
                Dim layers = DirectCast(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                For Each subLine As classSubLine In SubLines
                    Dim distance As Double = If(subLine.Offset < 0, subLine.Offset - offset, subLine.Offset + offset)
                    For Each moved As Curve In curve.GetOffsetCurves(distance)
                        Dim first As Point3d = moved.GetClosestPointTo(ActualStartingPoint, False)
                        Dim last As Point3d = moved.GetClosestPointTo(ActualEndingPoint, False)
                        For Each piece As Curve In moved.GetSplitCurves(New Point3dCollection({first, last}))
                            ' only the piece from the begin to the end point
                            If Not ((piece.StartPoint.IsEqualTo(first) AndAlso piece.EndPoint.IsEqualTo(last)) OrElse
                                    (piece.StartPoint.IsEqualTo(last) AndAlso piece.EndPoint.IsEqualTo(first))) Then Continue For
                            If subLine.Layer <> "" Then
                                If Not layers.Has(subLine.Layer) Then
                                    Dim layer As New LayerTableRecord With {.Name = subLine.Layer}
                                    layers.UpgradeOpen()
                                    layers.Add(layer)
                                    tr.AddNewlyCreatedDBObject(layer, True)
                                End If
                                piece.Layer = subLine.Layer
                            End If
                            space.AppendEntity(piece)
                            tr.AddNewlyCreatedDBObject(piece, True)
                        Next
                    Next
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>Erases the picked entity, which the window then lets go.</summary>
    Public Sub EraseSelectedEntities()
        Dim curve As Curve = formMLine.AppVars.CurveEntity
        If curve Is Nothing Then Return
        Dim doc = AcApp.DocumentManager.MdiActiveDocument
        Using doclock = doc.LockDocument()
            Using tr As Transaction = doc.TransactionManager.StartTransaction()
                Dim entity = tr.GetObject(curve.ObjectId, OpenMode.ForWrite)
                entity.Erase()
                tr.Commit()
            End Using
        End Using
        curve.Unhighlight()
        formMLine.AppVars.CurveEntity = Nothing
        formMLine.selAlignment = Nothing
    End Sub

    ''' <summary>Saves the pattern to the file the user names; the pattern takes the file's name.</summary>
    Public Sub Save()
        Using dialog As New SaveFileDialog With {.Filter = "Multi-Line Pattern (*.mlp)|*.mlp", .FileName = Name & ".mlp"}
            If dialog.ShowDialog() <> DialogResult.OK Then Return
            Name = Path.GetFileNameWithoutExtension(dialog.FileName)
            Dim pattern As New XElement("MLine", New XAttribute("name", Name),
                SubLines.Select(Function(s) New XElement("SubLine", New XAttribute("name", s.Name), New XAttribute("payItemId", s.PayItemId),
                    New XAttribute("payItemDescription", s.PayItemDescription), New XAttribute("layer", s.Layer),
                    New XAttribute("offset", s.Offset.ToString("R", Globalization.CultureInfo.InvariantCulture)))))
            pattern.Save(dialog.FileName)
        End Using
    End Sub

    ''' <summary>Replaces the pattern by the one in the file the user picks.</summary>
    Public Sub Open()
        Using dialog As New OpenFileDialog With {.Filter = "Multi-Line Pattern (*.mlp)|*.mlp"}
            If dialog.ShowDialog() <> DialogResult.OK Then Return
            Dim pattern As XElement = XElement.Load(dialog.FileName)
            Name = Path.GetFileNameWithoutExtension(dialog.FileName)
            SubLines = pattern.Elements("SubLine").Select(Function(e) New classSubLine With {
                .Name = CStr(e.Attribute("name")), .PayItemId = CStr(e.Attribute("payItemId")),
                .PayItemDescription = CStr(e.Attribute("payItemDescription")), .Layer = CStr(e.Attribute("layer")),
                .Offset = Double.Parse(CStr(e.Attribute("offset")), Globalization.CultureInfo.InvariantCulture)}).ToList()
        End Using
    End Sub
End Class
