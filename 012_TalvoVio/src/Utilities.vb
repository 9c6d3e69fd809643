Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class Utilities

    ''' <summary>
    ''' The object is opened for read outside the transaction, which ends on return, so it stays
    ''' readable; the caller closes it (Dispose). Every failure is rethrown as System.Exception with
    ''' a message prefix, so callers only need to catch that one type.
    ''' </summary>
    Public Shared Function GetDBObject(objectID As ObjectId) As DBObject
        Dim dbObjectTemp As DBObject = Nothing
        Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database
        Using trans As Transaction = db.TransactionManager.StartTransaction
            Try
                dbObjectTemp = objectID.Open(OpenMode.ForRead)
                Return dbObjectTemp
            Catch ex_civ As Autodesk.Civil.CivilException
                Throw New System.Exception("Error retrieving object by id: " & ex_civ.Message)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Throw New System.Exception("Error retrieving object by id: " & ex.Message)
            Catch ex As System.Exception
                Throw New System.Exception("Error retrieving object by id: " & ex.Message)
            End Try
        End Using
    End Function

    Public Shared Function GetObject(handle As Long) As DBObject
        Dim dbObjectTemp As DBObject = Nothing
        Dim objectHandle As New Handle(handle)
        Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Try
                ' False means no id is created for a handle that isn't found, so such a handle
                ' throws and is wrapped below. The last argument is reserved. As in GetDBObject,
                ' the object is opened outside the transaction and the caller closes it.
                Dim foundId As ObjectId = db.GetObjectId(False, objectHandle, 0)
                dbObjectTemp = foundId.Open(OpenMode.ForRead)
                Return dbObjectTemp
            Catch ex_civ As Autodesk.Civil.CivilException
                Throw New System.Exception("Error retrieving object by handle: " & ex_civ.Message)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Throw New System.Exception("Error retrieving object by handle: " & ex.Message)
            Catch ex As System.Exception
                Throw New System.Exception("Error retrieving object by handle: " & ex.Message)
            End Try
        End Using
    End Function

    Public Shared Function CreateLayer(ByVal layerName As String) As Boolean
        Dim _boolean As Boolean = False
        Dim db As Database = acApp.DocumentManager.MdiActiveDocument.Database
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Try
                Dim layerTbl As LayerTable = trans.GetObject(db.LayerTableId, OpenMode.ForWrite)


                ' Returning before Commit lets Using abort the transaction. Nothing has been
                ' changed at this point, so the drawing is unaffected.
                If (layerTbl.Has(layerName)) Then
                    Return True
                End If
                Dim newLayer As New LayerTableRecord
                newLayer.Name = layerName
                layerTbl.Add(newLayer)
                ' The new record must be registered with the transaction so it is committed
                ' together with the table change.
                trans.AddNewlyCreatedDBObject(newLayer, True)
                trans.Commit()
                Return True

            Catch ex_civ As Autodesk.Civil.CivilException
                Throw New System.Exception("Error creating layer: " & ex_civ.Message)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Throw New System.Exception("Error creating layer: " & ex.Message)
            Catch ex As System.Exception
                Throw New System.Exception("Error creating layer: " & ex.Message)
            End Try
        End Using
        Return _boolean
    End Function

    ''' <summary>
    ''' In a 32-bit process this always returns False. In a 64-bit process it returns True only when
    ''' SOFTWARE\Wow6432Node can be opened.
    ''' </summary>
    Public Shared Function Is64Bit() As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Dim isWow As Boolean = False
        If IntPtr.Size = 4 Then
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE")
        Else 'Try 64 bit first
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node")
            isWow = True
            If regKey Is Nothing Then 'If not found, try 32
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE")
                isWow = False
            End If
        End If
        If regKey IsNot Nothing Then regKey.Close()
        Return isWow
    End Function
End Class
