Imports Autodesk.Civil.Runtime

''' <summary>
''' The base of the pipe-network rules. Civil 3D calls the public entry points with the state of the part
''' the rule runs on; each hands on to its overridable ...Implement, which does nothing here.
''' </summary>
Public Class RuleTemplate

    Public Sub GetInputParameters(networkState As PipeNetworkState)
        GetInputParametersImplement(networkState)
    End Sub

    Public Sub GetOutputParameters(networkState As PipeNetworkState)
        GetOutputParametersImplement(networkState)
    End Sub

    Public Sub ValidateRule(networkState As PipeNetworkState)
        ValidateRuleImplement(networkState)
    End Sub

    Public Sub ApplyRule(networkState As PipeNetworkState)
        ApplyRuleImplement(networkState)
    End Sub

    Protected Overridable Sub GetInputParametersImplement(networkState As PipeNetworkState)
    End Sub

    Protected Overridable Sub GetOutputParametersImplement(networkState As PipeNetworkState)
    End Sub

    Protected Overridable Sub ValidateRuleImplement(networkState As PipeNetworkState)
    End Sub

    Protected Overridable Sub ApplyRuleImplement(networkState As PipeNetworkState)
    End Sub
End Class
