' Lets the user pick an object and returns it wrapped in a SelectedEntity, with a message and
' layer describing what was picked. GetEntity attaches OnPromptForEntityEnding to the editor only
' for the length of one prompt. That handler runs before the prompt returns and fills the shared
' selEnt from the pick. For a block reference from an external reference, it picks again at the
' same point to reach the nested object, and reads that object from the xref database. GetEntity
' then adds a default message if the handler left it empty, and returns the same shared instance.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports System.Windows.Forms

Public Class PromptForEntityEndingEventHandler
    ''' <summary>
    ''' Shared between GetEntity and the event handler, because the handler is called by the editor
    ''' and cannot receive the object any other way; each GetEntity call replaces it.
    ''' </summary>
    Public Shared selEnt As SelectedEntity = Nothing

    Public Shared Function GetEntity(doc As Document, civilTran As Transaction, ByVal message As String) As SelectedEntity
        selEnt = New SelectedEntity
        Try
            ' Must be attached before Editor.GetEntity, since the event is raised while that
            ' prompt is still running.
            AddHandler doc.Editor.PromptForEntityEnding, AddressOf OnPromptForEntityEnding
            Dim options As New PromptEntityOptions(vbNewLine & message)
            Dim result As PromptEntityResult = doc.Editor.GetEntity(options)
            If result.Status = PromptStatus.OK Then
                selEnt.SelectedObject = civilTran.GetObject(result.ObjectId, OpenMode.ForRead)
                ' The handler only writes a message for objects it recognises; any other pick,
                ' such as a plain line in the current drawing, falls back to its object id here.
                If selEnt.Message = Nothing Or selEnt.Message = String.Empty Then selEnt.Message = "Object Id: " & selEnt.SelectedObject.ObjectId.ToString
            Else
                message = Nothing
                Return Nothing
            End If
            Return selEnt
        Catch ex As System.Exception
            message = Nothing
            Return Nothing
        Finally
            ' Detaching in Finally keeps the handler from firing on later entity prompts, even
            ' when the prompt fails or throws.
            RemoveHandler doc.Editor.PromptForEntityEnding, AddressOf OnPromptForEntityEnding
        End Try
    End Function

    Public Shared Sub OnPromptForEntityEnding(sender As Object, e As Autodesk.AutoCAD.EditorInput.PromptForEntityEndingEventArgs)

        ' A cancelled or failed pick leaves selEnt untouched.
        If e.Result.Status = PromptStatus.OK Then
            Dim ed As Editor = DirectCast(sender, Editor)
            Dim objId = e.Result.ObjectId
            Dim db As Database = objId.Database
            Dim retCrv As Curve = Nothing

            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim brf As BlockReference = TryCast(tr.GetObject(objId, OpenMode.ForRead), BlockReference)
                If Not brf Is Nothing Then
                    Dim id As ObjectId = brf.BlockTableRecord
                    Dim br As BlockTableRecord = DirectCast(tr.GetObject(id, OpenMode.ForRead), BlockTableRecord)

                    If Not br Is Nothing Then
                        ' Xref objects cannot be reached through the reference's own id, so the
                        ' nested entity under the pick point is looked up instead.
                        If br.IsFromExternalReference Then
                            ' Reusing the picked point non-interactively means the user is not
                            ' asked to pick a second time.
                            Dim pneo As New PromptNestedEntityOptions("")
                            pneo.NonInteractivePickPoint = e.Result.PickedPoint
                            pneo.UseNonInteractivePickPoint = True
                            Dim pner As PromptNestedEntityResult = ed.GetNestedEntity(pneo)
                            If pner.Status = PromptStatus.OK Then
                                Try
                                    Dim selectedXrfId As ObjectId = pner.ObjectId
                                    Dim xrefDb As Database = br.GetXrefDatabase(True)
                                    ' The working database is switched to the xref while its
                                    ' objects are read, and is set back to the host drawing in
                                    ' Finally.
                                    HostApplicationServices.WorkingDatabase = xrefDb

                                    Using xrfTr As Transaction = xrefDb.TransactionManager.StartTransaction()
                                        Dim selectedObject As DBObject = xrfTr.GetObject(selectedXrfId, OpenMode.ForRead)
                                        ' A DXF name starting with "aecc" marks a Civil 3D object;
                                        ' an Alignment is tried first, then the general Aec entity
                                        ' type, since both expose BaseCurve.
                                        If selectedObject.Id.ObjectClass.DxfName.ToLower.StartsWith("aecc") Then 'pick alignment
                                            Dim al As Alignment = TryCast(xrfTr.GetObject(selectedObject.Id, OpenMode.ForRead), Alignment)
                                            If Not al Is Nothing Then
                                                retCrv = al.BaseCurve
                                                selEnt.Message = "Alignment: " & al.Name
                                                selEnt.EntitysLayer = al.Layer
                                            Else
                                                ' Open as an aecc entity
                                                Dim celem As Autodesk.Aec.DatabaseServices.Entity = TryCast(xrfTr.GetObject(selectedObject.Id, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.Entity)
                                                If Not celem Is Nothing Then
                                                    retCrv = celem.BaseCurve
                                                    selEnt.Message = "Object Id: " & selectedObject.Id.ToString
                                                    selEnt.EntitysLayer = celem.Layer
                                                End If
                                            End If
                                        ElseIf TypeOf selectedObject Is PolylineVertex3d Then
                                            Dim pline3d As Curve = TryCast(xrfTr.GetObject(selectedObject.OwnerId, OpenMode.ForRead), Curve)
                                            If Not pline3d Is Nothing Then
                                                ' The clone is made so that the curve does not
                                                ' depend on the xref transaction, which ends when
                                                ' this block closes.
                                                retCrv = DirectCast(pline3d.Clone, Curve)
                                                selEnt.Message = "Object Id: " & selectedObject.Id.ToString
                                                selEnt.EntitysLayer = pline3d.Layer
                                            End If
                                        Else
                                            Dim crv As Curve = TryCast(xrfTr.GetObject(selectedObject.Id, OpenMode.ForRead), Curve)
                                            If Not crv Is Nothing Then
                                                retCrv = DirectCast(crv.Clone, Curve)
                                                selEnt.Message = "Object Id: " & selectedObject.Id.ToString
                                                selEnt.EntitysLayer = crv.Layer
                                            End If
                                        End If

                                        ' A 3D polyline, whether reached from a vertex or picked
                                        ' directly, is converted through
                                        ' Pline.CreatePolylineFromPolyline3d.
                                        If TypeOf retCrv Is Polyline3d Then
                                            Dim pline3d As Polyline3d = TryCast(retCrv, Polyline3d)
                                            If Not pline3d Is Nothing Then retCrv = Pline.CreatePolylineFromPolyline3d(pline3d)
                                        End If

                                        xrfTr.Commit()
                                    End Using

                                Catch ex As System.Exception
                                Finally
                                    ' Restoring here keeps the host drawing as the working
                                    ' database even if reading the xref throws.
                                    HostApplicationServices.WorkingDatabase = db
                                End Try
                            End If
                        End If
                    End If
                Else
                    ' Outside of blocks, only Civil 3D objects are handled; other curves in the
                    ' host drawing get the default message from GetEntity.
                    Dim dbObj As DBObject = tr.GetObject(e.Result.ObjectId, OpenMode.ForRead)
                    If dbObj.Id.ObjectClass.DxfName.ToLower.StartsWith("aecc") Then  'pick alignment
                        Dim al As Alignment = TryCast(tr.GetObject(dbObj.Id, OpenMode.ForRead), Alignment)
                        If Not al Is Nothing Then
                            retCrv = al.BaseCurve
                            selEnt.Message = "Alignment: " & al.Name
                            selEnt.EntitysLayer = al.Layer
                        Else
                            ' Open as an aecc entity
                            Dim celem As Autodesk.Aec.DatabaseServices.Entity = TryCast(tr.GetObject(dbObj.Id, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.Entity)
                            If Not celem Is Nothing Then
                                retCrv = celem.BaseCurve
                                selEnt.Message = "Object Id: " & dbObj.Id.ToString
                                selEnt.EntitysLayer = celem.Layer
                            End If
                        End If
                    End If
                End If
                tr.Commit()
            End Using
        End If
    End Sub
End Class
