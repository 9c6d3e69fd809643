' Registers the ELS command, which opens the existing-lane-slope form as a modeless window and
' reports AutoCAD runtime errors in a message box.
Imports Autodesk.AutoCAD.Runtime

Imports System.Windows.Forms

Public Class Command
    Private civilEd As Autodesk.AutoCAD.EditorInput.Editor = Nothing
    Private civilDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
    Private civilDb As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
    Private roadwayType As String = String.Empty
    Private cancelCommand As Boolean = False

    <CommandMethod("ELS", CommandFlags.Modal)>
    Public Sub ELSShowDialog()
        Try
            ' Being modeless, the form stays open after the command returns, so the user can keep
            ' working in the drawing while it is shown.
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(New ExistingSlopeForm())
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Error occured - " & ex.Message)
        End Try
    End Sub

End Class
