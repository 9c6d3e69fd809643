' Writes and removes extended data (XData) on drawing objects under the application name in
' RegAppName. CopyResultBufferToXData first registers the needed application names through
' AddRegAppTableRecord in the same transaction, because XData can only name a registered
' application, and then writes one buffer to each object. Both writing methods lock the document
' and commit in Finally, so changes made before an exception are committed even though the
' exception propagates.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application
Public Class XData

    ''' <summary>
    ''' Application name registered in the drawing; it is also the default name whose XData
    ''' RemoveXData clears.
    ''' </summary>
    Public Const RegAppName As String = "PELTELINEntityManager"

    ''' <summary>
    ''' Holds the id of the object most recently written by CopyResultBufferToXData.
    ''' </summary>
    Private CurrentObjectID As ObjectId = New ObjectId

#Region "Xdata"

    Public Function CopyResultBufferToXData(ByVal rb As ResultBuffer,
                                            ByVal ObjectIDs() As ObjectId,
                                            Optional ByVal doc As Document = Nothing) _
                                            As Boolean


        CopyResultBufferToXData = False
        ' Without a document argument the active document is used.
        If doc Is Nothing Then doc = acApp.DocumentManager.MdiActiveDocument
        Using olck As DocumentLock = doc.LockDocument
            Using t As Transaction = doc.TransactionManager.StartTransaction


                Try


                    ' Registration must come before writing, because setting XData that names an
                    ' unregistered application fails.
                    Me.AddRegAppTableRecord(t, doc)
                    For Each entityId As ObjectId In ObjectIDs
                        CurrentObjectID = entityId
                        Dim pt As DBObject = t.GetObject(entityId,
                                                        OpenMode.ForWrite)

                        ' Write the XData to the point
                        pt.XData = rb
                        ' Reading XData back dumps each typed value to debug output, showing what
                        ' the object actually stored.
                        If pt.XData IsNot Nothing Then
                            Debug.WriteLine("Result Buffer XData After .........")
                            Dim xDataEnumerator As ResultBufferEnumerator = pt.XData.GetEnumerator()
                            While (xDataEnumerator.MoveNext())
                                Dim xValue As TypedValue = xDataEnumerator.Current
                                Debug.WriteLine(xValue.TypeCode.ToString & " : " & xValue.Value.ToString)
                            End While
                        Else
                            Debug.WriteLine("Result Buffer XData After the EMPTY")
                        End If

                    Next
                    CopyResultBufferToXData = True

                Finally
                    ' Commit runs in Finally, so objects written before an exception keep their
                    ' new XData.
                    t.Commit()
                End Try
            End Using
        End Using

    End Function


    Public Function RemoveXData(ByVal sDBObjectId As ObjectId, ByVal doc As Document, Optional ByVal RegAppNameCol As Object = Nothing) As Boolean
        ' Defaults to this class's own application name.
        Dim appNames As String() = {RegAppName}

        RemoveXData = False

        System.Diagnostics.Debug.WriteLine("Current scope is " & System.Reflection.MethodBase.GetCurrentMethod().Name)
        If Not RegAppNameCol Is Nothing Then
            ' The optional argument must be a String array; other types fail this cast.
            appNames = CType(RegAppNameCol, String())
        End If
        Dim sDBObject As Entity
        With doc

            Using olck As DocumentLock = .LockDocument
                Using t As Transaction = .TransactionManager.StartTransaction
                    Try
                        ' False excludes erased objects, so an erased id throws.
                        sDBObject = t.GetObject(sDBObjectId, OpenMode.ForWrite, False)
                        For Each App As String In appNames
                            If sDBObject.GetXDataForApplication(App) IsNot Nothing Then
                                Dim rb As New ResultBuffer
                                ' Setting XData to a buffer that holds only the application name
                                ' clears that application's data and leaves other applications'
                                ' XData on the object.
                                rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, App))
                                sDBObject.XData = rb
                            End If
                        Next
                        RemoveXData = True
                    Finally
                        ' As in CopyResultBufferToXData, commit runs even on failure.
                        t.Commit()
                    End Try
                End Using
            End Using
        End With


    End Function


    ''' <summary>
    ''' Registers each of the three application names that the drawing's RegAppTable lacks. It uses
    ''' the caller's transaction, so the records are committed or discarded along with it.
    ''' </summary>
    Public Sub AddRegAppTableRecord(ByVal civilTransaction As Transaction, ByVal civilDocument As Document)
        Try
            Dim arrayRegApps() As String = {RegAppName, "AeccUiQTOEntityPayItemData", "AeccUiQTOPayItemFormulaParameters"}
            ' Opened for read and upgraded only when a name is missing, so a drawing that already
            ' has every name is not modified.
            Dim regAppTbl As RegAppTable = civilTransaction.GetObject(civilDocument.Database.RegAppTableId, OpenMode.ForRead, False)
            For Each appName As String In arrayRegApps
                If Not regAppTbl.Has(appName) Then
                    regAppTbl.UpgradeOpen()
                    Dim regAppTblRcd As New RegAppTableRecord()
                    regAppTblRcd.Name = appName
                    regAppTbl.Add(regAppTblRcd)
                    ' Each new record is added to the transaction so that the transaction takes
                    ' ownership and closes it on commit.
                    civilTransaction.AddNewlyCreatedDBObject(regAppTblRcd, True)
                End If
            Next
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Throw ex
        Catch ex As System.SystemException
            Throw ex
        End Try

    End Sub
#End Region


End Class
