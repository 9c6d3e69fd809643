Imports Autodesk.AutoCAD.Runtime

Namespace MLineTool
    ''' <summary>
    ''' The command that opens the multi-line tool; one window at a time.
    ''' </summary>
    Public Class Commands
        ''' <summary>Set while the window is open; the window clears it when it closes.</summary>
        Public Shared IsWindowRunning As Boolean = False

        <CommandMethod("MLineTool")>
        Public Shared Sub ShowMLineTool()
            If IsWindowRunning Then Return
            IsWindowRunning = True
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(New formMLine())
        End Sub
    End Class
End Namespace
