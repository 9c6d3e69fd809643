Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' The start of Utilities' regrading: in layout, the current pipe is set to cover and slope against its
''' reference surface (ApplyForSurface), or against a ground of 0 without one (ApplyWithoutSurface). The
''' bool parameter "Cover Only" keeps the pipe level.
''' </summary>
Public Class CoverAndSlopeRule
    Inherits RuleTemplate

    Protected Overrides Sub ApplyRuleImplement(networkState As PipeNetworkState)
        Dim oPipe As Pipe = Utilities.GetCurrentPipe(networkState)
        If oPipe Is Nothing Then
            Return
        End If
        Dim bCoverOnly As Boolean = Utilities.BoolMapContainsKey(networkState.ParamsBool, "Cover Only") AndAlso networkState.ParamsBool.Value("Cover Only")
        Dim oSurface As Surface = Nothing
        If Not oPipe.RefSurfaceId.IsNull Then
            oSurface = Utilities.CreateReadOnlyEntity(oPipe.RefSurfaceId)
        End If
        If oSurface IsNot Nothing Then
            Utilities.ApplyForSurface(networkState, oPipe, oSurface, bCoverOnly)
        Else
            Utilities.ApplyWithoutSurface(networkState, oPipe, bCoverOnly)
        End If
    End Sub
End Class
