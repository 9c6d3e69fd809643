Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Shortcuts to the document that is active at the moment of the call.
''' </summary>
Public NotInheritable Class Active
    Public Shared ReadOnly Property Editor As Editor
        Get
            Return Application.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property

    Public Shared ReadOnly Property Database As Database
        Get
            Return Application.DocumentManager.MdiActiveDocument.Database
        End Get
    End Property

    ''' <summary>
    ''' Writes the message on its own line of the command line.
    ''' </summary>
    Public Shared Sub InfoMessage(ByVal msg As String)
        Editor.WriteMessage(msg & Environment.NewLine)
    End Sub
End Class
