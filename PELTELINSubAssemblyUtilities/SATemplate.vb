Imports Autodesk.Civil.Runtime

''' <summary>
''' The base of the subassemblies. The corridor calls the four public entry points with its CorridorState at each station:
''' first the logical names (targets), the input and the output parameters are registered, then the subassembly draws.
''' Each hands on to the overridable Implement method, which does nothing here.
''' </summary>
Public MustInherit Class SATemplate

    Public Sub GetLogicalNames(corridorState As CorridorState)
        GetLogicalNamesImplement(corridorState)
    End Sub

    Public Sub GetInputParameters(corridorState As CorridorState)
        GetInputParametersImplement(corridorState)
    End Sub

    Public Sub GetOutputParameters(corridorState As CorridorState)
        GetOutputParametersImplement(corridorState)
    End Sub

    Public Sub Draw(corridorState As CorridorState)
        DrawImplement(corridorState)
    End Sub

    Protected Overridable Sub GetLogicalNamesImplement(corridorState As CorridorState)
    End Sub

    Protected Overridable Sub GetInputParametersImplement(corridorState As CorridorState)
    End Sub

    Protected Overridable Sub GetOutputParametersImplement(corridorState As CorridorState)
    End Sub

    Protected Overridable Sub DrawImplement(corridorState As CorridorState)
    End Sub

End Class
