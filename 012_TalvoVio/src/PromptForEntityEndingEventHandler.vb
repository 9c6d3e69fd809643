' Prompts the user to pick an entity and, while the pick is being finished, hooks the editor so
' that a pick on an external reference yields a usable curve. The handler finds the nested object
' under the pick point inside the xref. It extracts a curve from a Civil alignment, another Civil
' object, a 3D polyline vertex or a plain curve, and moves it into host coordinates. It then
' appends the curve to the current space and swaps the selection for that new entity. The shared
' selEnt carries the display message and a replacement flag from the handler back to GetEntity.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class PromptForEntityEndingEventHandler
    ''' <summary>
    ''' Shared because the event handler has no other route to the object GetEntity returns.
    ''' </summary>
    Public Shared selEnt As SelectedEntity = Nothing

    Public Shared Function GetEntity(doc As Document, _
                                       civilTran As Transaction, _
                                       message As String) As SelectedEntity

        ' A fresh instance per call keeps Message and Remove from a previous pick from leaking
        ' into this one.
        selEnt = New SelectedEntity()

        'Retrieve handle to the AutoCAD editor.
        Dim editor As Editor = doc.Editor

        Try
            'Hook up event for selection on blocks.
            AddHandler editor.PromptForEntityEnding, AddressOf OnPromptForEntityEnding

            'Set up PromptEntityOptions.
            Dim options As PromptEntityOptions = New PromptEntityOptions(ControlChars.CrLf + message)

            'Make the call to get the entity.
            Dim result As PromptEntityResult = editor.GetEntity(options)

            'Verify result is successful.
            If result.Status = PromptStatus.OK Then
                ' If the handler replaced the selection, this id is the appended copy rather than
                ' the xref block.
                selEnt.SelectedObject = civilTran.GetObject(result.ObjectId, OpenMode.ForRead)

                'Set the message if it hasn't been set yet.
                If selEnt.Message = Nothing Or selEnt.Message = String.Empty Then
                    ' Fallback text for picks the handler gave no message, such as plain entities
                    ' in the host drawing.
                    selEnt.Message = "Object Id: " & selEnt.SelectedObject.ObjectId.ToString()
                End If
            Else
                'Clear objects before returning.
                message = Nothing
                ' Cancelled or failed prompts return Nothing, so callers must check for it.
                Return Nothing
            End If

            'Return object selected.
            Return selEnt

        Catch ex As Exception
            'Clear variables before returning.
            message = Nothing
            ' Any exception during the prompt is swallowed and reported to the caller only as
            ' Nothing.
            Return Nothing

        Finally
            'Unhook event so editor returns to normal state when command finishes.
            RemoveHandler editor.PromptForEntityEnding, AddressOf OnPromptForEntityEnding
        End Try
    End Function

    ''' <summary>
    ''' Runs after the user picks but before editor.GetEntity returns, which is why a selection
    ''' replaced here changes what GetEntity sees.
    ''' </summary>
    Public Shared Sub OnPromptForEntityEnding(sender As Object, e As PromptForEntityEndingEventArgs)

        If e.Result.Status = PromptStatus.OK Then
            Dim ed As Editor = DirectCast(sender, Editor)
            Dim id As ObjectId = e.Result.ObjectId
            ' The host drawing; objects from the xref are copied into it.
            Dim db As Database = id.Database

            Dim newPolyline As Curve = Nothing

            Using tr As Transaction = db.TransactionManager.StartTransaction
                ' TryCast sends every pick that is not a block reference to the Else branch below.
                Dim objBlockRef As BlockReference = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)

                If objBlockRef IsNot Nothing Then
                    Dim objdbBlockTblRcdId As ObjectId = objBlockRef.BlockTableRecord
                    Dim objdbBlockTblRcd As BlockTableRecord = DirectCast(tr.GetObject(objdbBlockTblRcdId, OpenMode.ForRead), BlockTableRecord)
                    If objdbBlockTblRcd IsNot Nothing Then

                        ' Only xref blocks are handled; a pick on an ordinary block reference
                        ' passes through unchanged.
                        If objdbBlockTblRcd.IsFromExternalReference Then
                            ' Re-runs the pick at the same point without prompting, to reach the
                            ' object nested inside the xref.
                            Dim subResult As PromptNestedEntityOptions = New PromptNestedEntityOptions("")
                            subResult.NonInteractivePickPoint = e.Result.PickedPoint
                            subResult.UseNonInteractivePickPoint = True

                            Dim nestedRes As PromptNestedEntityResult = ed.GetNestedEntity(subResult)

                            If nestedRes.Status = PromptStatus.OK Then
                                Try
                                    Dim selId As ObjectId = nestedRes.ObjectId

                                    Dim xdb As Database = objdbBlockTblRcd.GetXrefDatabase(True)

                                    ' The xref database is made the working database while its
                                    ' objects are read; the host is restored right after and again
                                    ' in Finally, so an error cannot leave the xref as the working
                                    ' database.
                                    HostApplicationServices.WorkingDatabase = xdb

                                    Using xdbTrans As Transaction = xdb.TransactionManager.StartTransaction()

                                        'Get entity from block.
                                        Dim pickedObject As DBObject = xdbTrans.GetObject(selId, OpenMode.ForRead)

                                        ' Civil objects are recognised by the prefix of their DXF
                                        ' class name.
                                        If pickedObject.Id.ObjectClass.DxfName.ToLower.StartsWith("aecc") Then
                                            If TypeOf xdbTrans.GetObject(pickedObject.Id, OpenMode.ForRead) Is Autodesk.Civil.DatabaseServices.Alignment Then
                                                Dim selectedAlignmentFromXref As Autodesk.Civil.DatabaseServices.Alignment = TryCast(xdbTrans.GetObject(pickedObject.Id, OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Alignment)
                                                If selectedAlignmentFromXref IsNot Nothing Then
                                                    newPolyline = selectedAlignmentFromXref.BaseCurve
                                                    selEnt.Message = "Alignment: " & selectedAlignmentFromXref.Name
                                                End If
                                            Else
                                                Dim selObjFiltered As Autodesk.Civil.DatabaseServices.Entity = TryCast(xdbTrans.GetObject(pickedObject.Id, OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Entity)
                                                If selObjFiltered IsNot Nothing Then
                                                    newPolyline = selObjFiltered.BaseCurve
                                                    selEnt.Message = "Object Id: " & pickedObject.Id.ToString()
                                                End If
                                            End If
                                        Else
                                            ' Picking a 3D polyline inside an xref returns one of
                                            ' its vertices, so the owning polyline is used
                                            ' instead. It is cloned so the copy can be added to
                                            ' the host while the xref object stays untouched.
                                            If TypeOf pickedObject Is Autodesk.AutoCAD.DatabaseServices.PolylineVertex3d Then
                                                Dim ownerCurve As Curve = TryCast(xdbTrans.GetObject(pickedObject.OwnerId, OpenMode.ForRead), Curve)
                                                If ownerCurve IsNot Nothing Then
                                                    newPolyline = CType(ownerCurve.Clone, Curve)
                                                    selEnt.Message = "Object Id: " & pickedObject.Id.ToString()
                                                End If
                                            Else
                                                Dim selObjFiltered As Curve = TryCast(xdbTrans.GetObject(pickedObject.Id, OpenMode.ForRead), Curve)
                                                If selObjFiltered IsNot Nothing Then
                                                    newPolyline = CType(selObjFiltered.Clone, Curve)
                                                    selEnt.Message = "Object Id: " & pickedObject.Id.ToString()
                                                End If
                                            End If
                                        End If

                                        ' A 3D polyline is handed to the Pline helper, and its
                                        ' result replaces the curve appended below.
                                        If TypeOf newPolyline Is Polyline3d Then
                                            Dim pline3d As Polyline3d = TryCast(newPolyline, Polyline3d)
                                            If pline3d IsNot Nothing Then
                                                newPolyline = Pline.CreatePolylineFromPolyline3d(pline3d)
                                            End If
                                        End If

                                        xdbTrans.Commit()
                                    End Using

                                    HostApplicationServices.WorkingDatabase = db

                                    If newPolyline IsNot Nothing Then
                                        ' The curve is in the xref's coordinates; the nested pick's
                                        ' transform puts it where the xref shows it.
                                        newPolyline.TransformBy(nestedRes.Transform)
                                        ' Current space is model or paper space, whichever is
                                        ' active; it is opened for write so the copy can be
                                        ' appended.
                                        Dim ms As BlockTableRecord = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)

                                        If ms = Nothing Then
                                            newPolyline.Dispose()
                                            ' Leaving here skips tr.Commit, so the outer
                                            ' transaction is aborted when it is disposed.
                                            Exit Sub
                                        End If

                                        Dim objId As ObjectId = ms.AppendEntity(newPolyline)
                                        tr.AddNewlyCreatedDBObject(newPolyline, True)
                                        ' Queues a redraw so the new entity shows without waiting
                                        ' for the command to end.
                                        tr.TransactionManager.QueueForGraphicsFlush()

                                        ' NonGraphical with a zero subentity pointer marks the
                                        ' replacement as chosen by code rather than by a screen
                                        ' pick.
                                        Dim newSel As SelectedObject = New SelectedObject(objId, SelectionMethod.NonGraphical, IntPtr.Zero)
                                        ' Tells the caller that the returned object is the
                                        ' appended copy and not what the user clicked.
                                        selEnt.Remove = True
                                        ' After this, the prompt result and thus GetEntity carry
                                        ' the copy's id.
                                        e.ReplaceSelectedObject(newSel)
                                    Else
                                        ' Clearing the message makes GetEntity fall back to the
                                        ' Object Id text.
                                        selEnt.Message = String.Empty
                                        Exit Sub
                                    End If

                                Catch ex As Exception
                                    ' Errors are shown on the command line and not rethrown, so
                                    ' the selection stays the original xref block.
                                    selEnt.Message = String.Empty
                                    ed.WriteMessage(ControlChars.CrLf & ex.Message)
                                Finally
                                    HostApplicationServices.WorkingDatabase = db
                                End Try
                            End If
                        End If
                    End If
                Else
                    ' For a direct pick of a Civil object, only Message is set here and the
                    ' selection itself is not replaced.
                    Dim pickedObject As DBObject = tr.GetObject(e.Result.ObjectId, OpenMode.ForRead)
                    If pickedObject.Id.ObjectClass.DxfName.ToLower.StartsWith("aecc") Then
                        If TypeOf tr.GetObject(pickedObject.Id, OpenMode.ForRead) Is Autodesk.Civil.DatabaseServices.Alignment Then
                            Dim selectedAlignment As Autodesk.Civil.DatabaseServices.Alignment = TryCast(tr.GetObject(pickedObject.Id, OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Alignment)
                            If selectedAlignment IsNot Nothing Then
                                newPolyline = selectedAlignment.BaseCurve
                                selEnt.Message = "Alignment: " & selectedAlignment.Name
                            End If
                        Else
                            Dim selObjFiltered As Autodesk.Aec.DatabaseServices.Entity = TryCast(tr.GetObject(pickedObject.Id, OpenMode.ForRead), Autodesk.Aec.DatabaseServices.Entity)
                            If selObjFiltered IsNot Nothing Then
                                newPolyline = selObjFiltered.BaseCurve
                                selEnt.Message = "Object Id: " & pickedObject.Id.ToString()
                            End If
                        End If
                    End If
                End If

                ' Reached for every OK pick except the early exits above.
                tr.Commit()
            End Using
        End If
    End Sub
End Class
