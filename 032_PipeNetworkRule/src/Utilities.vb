' Shared helpers for a pipe network layout rule: they read the active document's network state,
' open entities through the working database's transaction manager, probe parameter maps and set
' pipe end elevations. ApplyForSurface and ApplyWithoutSurface first fix a pipe's upstream invert.
' It either continues from the elevation the previous pipe left in the network state or is derived
' from a cover depth below a surface or below zero. They then set the downstream end level or at a
' minimum slope. Both finish by storing the pipe's downstream Z as LastPipeElevation and resizing
' the attached structures, so each later call chains onto the pipe before it. Cover, slope and
' sentinel decisions all use the fuzzy comparisons with a 0.0001 tolerance.
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices

Public Class Utilities

    ''' <summary>
    ''' Sentinel for an elevation that has not been set; IsValidElevation treats anything within
    ''' 0.0001 of it as unset. The field has no As clause, so it is an Object holding a Double,
    ''' which is why IsValidElevation converts it with CType.
    ''' </summary>
    Public Shared c_INVALID_ELEVATION = 1.79E+308

    Public Shared Function GetNetworkState() As PipeNetworkState
        GetNetworkState = CivilApplication.ActiveDocument.NetworkState
    End Function

    ''' <summary>
    ''' Uses whichever database is current, so entities opened through it belong to that drawing's
    ''' transaction manager.
    ''' </summary>
    Private Shared Function GetTM() As Autodesk.AutoCAD.DatabaseServices.TransactionManager
        GetTM = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager
    End Function

    ''' <summary>
    ''' Any exception from GetObject, such as a null or erased id, is swallowed and Nothing is
    ''' returned, so callers must test the result.
    ''' </summary>
    Public Shared Function CreateReadOnlyEntity(id As Autodesk.AutoCAD.DatabaseServices.ObjectId) As Entity
        Dim Ent As Entity
        Try
            Ent = GetTM.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        Catch ex As Exception
            Ent = Nothing
        End Try
        CreateReadOnlyEntity = Ent
    End Function

    ''' <summary>
    ''' Same as CreateReadOnlyEntity but opens for write; ApplyForSurface and ApplyWithoutSurface
    ''' use this to get structures they later resize.
    ''' </summary>
    Public Shared Function CreateWritableEntity(id As Autodesk.AutoCAD.DatabaseServices.ObjectId) As Entity
        Dim Ent As Entity
        Try
            Ent = GetTM.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
        Catch ex As Exception
            Ent = Nothing
        End Try
        CreateWritableEntity = Ent
    End Function

    Public Shared Function GetCurrentPipe(oNetworkState As PipeNetworkState) As Pipe
        ' Returns Nothing when the current pipe id cannot be opened.
        GetCurrentPipe = CreateWritableEntity(oNetworkState.CurrentPipeId())
    End Function

    '' Utility Function:  Checks to see if a double map contains a given key .
    Public Shared Function DoubleMapContainsKey(paramMap As ParamDoubleCollection, ByVal strKey As String) As Boolean
        ' False when the map is Nothing, when Item throws for a missing key, or when Item returns
        ' Nothing.
        DoubleMapContainsKey = False
        If paramMap IsNot Nothing Then
            Try
                DoubleMapContainsKey = (paramMap.Item(strKey) IsNot Nothing)
            Catch ex As Exception
                DoubleMapContainsKey = False
            End Try
        End If
    End Function

    '' Utility Function:  Checks to see if a Long map contains a given key .
    Public Shared Function LongMapContainsKey(paramMap As ParamLongCollection, ByVal strKey As String) As Boolean
        ' Same rule as DoubleMapContainsKey: a Nothing map or a throwing lookup gives False.
        LongMapContainsKey = False
        If paramMap IsNot Nothing Then
            Try
                LongMapContainsKey = (paramMap.Item(strKey) IsNot Nothing)
            Catch ex As Exception
                LongMapContainsKey = False
            End Try
        End If
    End Function

    '' Utility Function:  Checks to see if a bool map contains a given key .
    Public Shared Function BoolMapContainsKey(paramMap As ParamBoolCollection, ByVal strKey As String) As Boolean
        ' Same rule as DoubleMapContainsKey: a Nothing map or a throwing lookup gives False.
        BoolMapContainsKey = False
        If paramMap IsNot Nothing Then
            Try
                BoolMapContainsKey = (paramMap.Item(strKey) IsNot Nothing)
            Catch ex As Exception
                BoolMapContainsKey = False
            End Try
        End If
    End Function

    Public Shared Function GetRadiusOfPipe(oPipe As Pipe) As Double
        GetRadiusOfPipe = 0
        If oPipe IsNot Nothing Then
            ' Inner radius: outer 0.6 with wall 0.05 gives (0.6 - 0.1) / 2 = 0.25. A Nothing pipe
            ' gives 0.
            GetRadiusOfPipe = (oPipe.OuterDiameterOrWidth - oPipe.WallThickness * 2) / 2
        End If
    End Function

    Public Shared Function GetLowestPipe(oStructure As [Structure]) As Pipe
        Dim lowestPipe As Pipe = Nothing
        If oStructure IsNot Nothing Then
            ' Returns Nothing for a Nothing structure or one with no connected pipes.
            For i As Integer = 0 To oStructure.ConnectedPipesCount - 1
                Dim currentPipe As Pipe = CreateReadOnlyEntity(oStructure.ConnectedPipe(i))
                If lowestPipe Is Nothing Then
                    lowestPipe = currentPipe
                ElseIf (currentPipe.Position.Z - currentPipe.OuterDiameterOrWidth / 2) < (lowestPipe.Position.Z - lowestPipe.OuterDiameterOrWidth / 2) Then
                    lowestPipe = currentPipe
                End If
            Next
        End If
        GetLowestPipe = lowestPipe
    End Function

    Public Shared Sub ApplyForSurface(oNetworkState As PipeNetworkState, oPipe As Pipe, oSurface As Surface, bCoverOnly As Boolean)
        Dim doubleMap As ParamDoubleCollection = oNetworkState.ParamsDouble

        ' Structures are opened for write before the pipe is changed so they can be resized to the
        ' new pipe depths at the end.
        Dim oStartStructure As [Structure] = CreateWritableEntity(oPipe.StartStructureId)
        Dim oEndStructure As [Structure] = CreateWritableEntity(oPipe.EndStructureId)

        Dim pipeLength2DCenterToCenter As Double = oPipe.Length2DCenterToCenter
        Dim lastPipeElevation As Double = oNetworkState.LastPipeElevation
        Dim flowDirection As FlowDirectionType = oPipe.FlowDirection
        Dim key_MaxCover As String = "111"
        ' maxCover is both the target cover depth and the threshold passed to IsMinCoverViolated
        ' below.
        Dim maxCover As Double = doubleMap.[Value](key_MaxCover)
        Dim dElevation As Double

        ' The upstream end is the start for StartToEnd and the end for EndToStart; only that end
        ' is anchored here. Any other flow direction throws.
        If IsValidElevation(lastPipeElevation) Then 'elevation got set for previous pipe
            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                PipeElevationModifer.startElevation(oPipe) = lastPipeElevation
            ElseIf flowDirection = FlowDirectionType.EndToStart Then 'Up
                PipeElevationModifer.endElevation(oPipe) = lastPipeElevation
            Else
                Throw New NotImplementedException("This Flow Direction is not supported now")
            End If
        Else
            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                ' Surface 100, maxCover 1.5, outer size 0.6 gives an upstream invert of 100 - 1.5
                ' - 0.3 = 98.2.
                dElevation = oSurface.FindElevationAtXY(oPipe.StartPoint.X, oPipe.StartPoint.Y) - maxCover
                'Set the pipe invert.
                'This needs to take the diameter of the pipe into account.
                '' We run into problems if the pipe is on a grade.
                PipeElevationModifer.startElevation(oPipe) = dElevation - oPipe.OuterDiameterOrWidth * 0.5
                ' If the pipe still has less cover than maxCover, the upstream end drops by the
                ' shortfall. A MinimumCover of 1.2 against 1.5 lowers it by 0.3.
                If FuzzyLessThan(oPipe.MinimumCover, maxCover) Then
                    PipeElevationModifer.startElevation(oPipe) = oPipe.StartPoint.Z - (maxCover - oPipe.MinimumCover)
                End If
            ElseIf flowDirection = FlowDirectionType.EndToStart Then 'Up
                dElevation = oSurface.FindElevationAtXY(oPipe.EndPoint.X, oPipe.EndPoint.Y) - maxCover
                'Set the pipe invert.
                'This needs to take the diameter of the pipe into account.
                '' We run into problems if the pipe is on a grade.
                PipeElevationModifer.endElevation(oPipe) = dElevation - oPipe.OuterDiameterOrWidth * 0.5
                If FuzzyLessThan(oPipe.MinimumCover, maxCover) Then
                    PipeElevationModifer.endElevation(oPipe) = oPipe.EndPoint.Z - (maxCover - oPipe.MinimumCover)
                End If
            Else
                Throw New NotImplementedException("This Flow Direction is not supported now")
            End If
        End If

        ' Cover-only mode copies the upstream Z onto the downstream end, leaving the pipe level.
        If bCoverOnly Then
            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                PipeElevationModifer.endElevation(oPipe) = oPipe.StartPoint.Z
            Else
                PipeElevationModifer.startElevation(oPipe) = oPipe.EndPoint.Z
            End If
        End If

        ' A second cover check shifts both ends down by the same shortfall, which keeps the
        ' current slope unchanged.
        If FuzzyLessThan(oPipe.MinimumCover, maxCover) Then
            Dim currentCover As Double
            currentCover = oPipe.MinimumCover
            PipeElevationModifer.startElevation(oPipe) = oPipe.StartPoint.Z - (maxCover - currentCover)
            PipeElevationModifer.endElevation(oPipe) = oPipe.EndPoint.Z - (maxCover - currentCover)
        End If

        If bCoverOnly = False Then 'Need to Check New Slope is greater than Min slope
            'Set the new Min slope.
            Dim key_MaxSlope As String = "107"
            Dim key_MinSlope As String = "106"
            'Valid values are -1000 to 1000
            Dim minSlope As Double = doubleMap.[Value](key_MinSlope) / 100

            'Valid values are -1000 to 1000
            Dim maxSlope As Double = doubleMap.[Value](key_MaxSlope) / 100

            'Valid values are between 0 and 100%
            Dim slope As Double
            slope = minSlope

            If flowDirection = FlowDirectionType.EndToStart Then
                ' For EndToStart the start is downstream, so it is set below the end. At slope
                ' 0.01 over 50 units the drop is 0.5.
                PipeElevationModifer.startElevation(oPipe) = oPipe.EndPoint.Z - (slope * pipeLength2DCenterToCenter)
            ElseIf flowDirection = FlowDirectionType.StartToEnd Then
                PipeElevationModifer.endElevation(oPipe) = oPipe.StartPoint.Z - (slope * pipeLength2DCenterToCenter)
            Else
                Throw New NotImplementedException("This Flow Direction is not supported now")
            End If

            Dim oPoints As Object = Nothing
            Dim oCovers As Object = Nothing
            Dim oDistances As Object = Nothing
            Dim bIsMinViolated As Boolean
            ' Only the Boolean result is used; the point, cover and distance outputs are ignored.
            bIsMinViolated = oPipe.IsMinCoverViolated(maxCover, oPoints, oCovers, oDistances)
            If bIsMinViolated Then
                Dim testSlope As Double
                Dim slopeIncrement As Double = 0.0001
                testSlope = slope
                ' Each pass steepens the trial slope by 0.0001. While it stays at or below
                ' maxSlope, the downstream end is reset to that slope. Past maxSlope, both ends
                ' are lowered by 1 per pass instead.
                While bIsMinViolated
                    testSlope = testSlope + slopeIncrement
                    If FuzzyLessThan(testSlope, maxSlope) Or FuzzyEqualTo(testSlope, maxSlope) Then 'max slope
                        If flowDirection = FlowDirectionType.EndToStart Then
                            PipeElevationModifer.startElevation(oPipe) = oPipe.EndPoint.Z - (testSlope * pipeLength2DCenterToCenter)
                        ElseIf flowDirection = FlowDirectionType.StartToEnd Then
                            PipeElevationModifer.endElevation(oPipe) = oPipe.StartPoint.Z - (testSlope * pipeLength2DCenterToCenter)
                        End If
                    Else
                        PipeElevationModifer.startElevation(oPipe) = oPipe.StartPoint.Z - 1
                        PipeElevationModifer.endElevation(oPipe) = oPipe.EndPoint.Z - 1
                    End If

                    bIsMinViolated = oPipe.IsMinCoverViolated(maxCover, oPoints, oCovers, oDistances)
                    ' The loop stops at a trial slope of 0.99 even if cover is still violated.
                    ' Starting from 0.01 that allows up to 9800 passes.
                    If testSlope >= 0.99 Then
                        Exit While
                    End If
                End While
            End If
        End If

        ' Must run before the next pipe is processed, since that call reads LastPipeElevation to
        ' anchor its upstream end.
        UpdateLastPipeElevation(oNetworkState, oPipe)

        If oStartStructure IsNot Nothing Then
            oStartStructure.ResizeByPipeDepths()
        End If
        If oEndStructure IsNot Nothing Then
            oEndStructure.ResizeByPipeDepths()
        End If
    End Sub

    ''' <summary>
    ''' Without a surface, cover is measured from elevation 0. Slope is applied once, with no cover
    ''' check, and unknown flow directions leave the pipe unchanged instead of throwing.
    ''' </summary>
    Public Shared Sub ApplyWithoutSurface(oNetworkState As PipeNetworkState, oPipe As Pipe, bCoverOnly As Boolean)
        Dim doubleMap As ParamDoubleCollection = oNetworkState.ParamsDouble

        Dim oStartStructure As [Structure] = CreateWritableEntity(oPipe.StartStructureId)
        Dim oEndStructure As [Structure] = CreateWritableEntity(oPipe.EndStructureId)

        Dim pipeLength2DCenterToCenter As Double = oPipe.Length2DCenterToCenter
        Dim lastPipeElevation As Double = oNetworkState.LastPipeElevation
        Dim flowDirection As FlowDirectionType = oPipe.FlowDirection
        Dim key_MinSlope As String = "106"
        Dim key_MaxCover As String = "111"
        Dim slope As Double
        Dim maxCover As Double

        If bCoverOnly = False Then
            ' In cover-only mode slope stays 0 and is not used.
            slope = doubleMap.[Value](key_MinSlope) / 100
        End If
        maxCover = doubleMap.[Value](key_MaxCover)

        If IsValidElevation(lastPipeElevation) Then 'elevation got set for previous pipe
            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                PipeElevationModifer.startElevation(oPipe) = lastPipeElevation
            ElseIf flowDirection = FlowDirectionType.EndToStart Then 'Up
                PipeElevationModifer.endElevation(oPipe) = lastPipeElevation
            End If
        Else
            Dim elevation As Double = 0

            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                elevation = elevation - maxCover
                ' maxCover 1.5 and outer size 0.6 give an upstream invert of 0 - 1.5 - 0.3 = -1.8.
                PipeElevationModifer.startElevation(oPipe) = elevation - oPipe.OuterDiameterOrWidth * 0.5
            ElseIf flowDirection = FlowDirectionType.EndToStart Then 'Up
                elevation = elevation - maxCover
                PipeElevationModifer.endElevation(oPipe) = elevation - oPipe.OuterDiameterOrWidth * 0.5
            End If
        End If

        If bCoverOnly = True Then
            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                PipeElevationModifer.endElevation(oPipe) = oPipe.StartPoint.Z
            Else
                PipeElevationModifer.startElevation(oPipe) = oPipe.EndPoint.Z
            End If
        Else
            If flowDirection = FlowDirectionType.StartToEnd Then 'Down
                ' Minimum slope 0.01 over 40 units sets the downstream end 0.4 below the upstream
                ' end.
                PipeElevationModifer.endElevation(oPipe) = oPipe.StartPoint.Z - slope * pipeLength2DCenterToCenter
            ElseIf flowDirection = FlowDirectionType.EndToStart Then 'Up
                PipeElevationModifer.startElevation(oPipe) = oPipe.EndPoint.Z - slope * pipeLength2DCenterToCenter
            End If
        End If

        UpdateLastPipeElevation(oNetworkState, oPipe)

        If oStartStructure IsNot Nothing Then
            oStartStructure.ResizeByPipeDepths()
        End If
        If oEndStructure IsNot Nothing Then
            oEndStructure.ResizeByPipeDepths()
        End If
    End Sub

    ''' <summary>
    ''' Records the downstream end's Z; for any other flow direction the stored value is left as it
    ''' was.
    ''' </summary>
    Private Shared Sub UpdateLastPipeElevation(oNetworkState As PipeNetworkState, oPipe As Pipe)
        If oPipe.FlowDirection = FlowDirectionType.StartToEnd Then
            oNetworkState.LastPipeElevation = oPipe.EndPoint.Z
        ElseIf oPipe.FlowDirection = FlowDirectionType.EndToStart Then
            oNetworkState.LastPipeElevation = oPipe.StartPoint.Z
        End If
    End Sub

    Public Shared Function IsValidElevation(lastElevation As Double) As Boolean
        ' True for any value not within 0.0001 of the sentinel.
        IsValidElevation = Not FuzzyEqualTo(lastElevation, CType(c_INVALID_ELEVATION, Double))
    End Function

    Public Shared Function FuzzyEqualTo(dVal As Double, dValue2 As Double) As Boolean
        Dim dEps As Double = 0.0001
        ' Uses an absolute tolerance, so 4 and 4.00005 compare equal but 4 and 4.0002 do not.
        FuzzyEqualTo = Math.Abs(dVal - dValue2) < dEps
    End Function

    Public Shared Function FuzzyLessThan(dLeftVal As Double, dRightVal As Double) As Boolean
        Dim ret As Boolean = False
        ' Strictly less and not within tolerance: 3.9 < 4 is True, but 3.99995 < 4 is False.
        If (dLeftVal < dRightVal) And Not (FuzzyEqualTo(dLeftVal, dRightVal)) Then
            ret = True
        End If
        FuzzyLessThan = ret
    End Function

    Public Shared Function FuzzyGreaterThan(dLeftVal As Double, dRightVal As Double) As Boolean
        Dim ret As Boolean = False
        ' Mirror of FuzzyLessThan: strictly greater and not within 0.0001.
        If (dLeftVal > dRightVal) And Not (FuzzyEqualTo(dLeftVal, dRightVal)) Then
            ret = True
        End If
        FuzzyGreaterThan = ret
    End Function

    Public Sub TestFuzzyLogic()
        Dim a As Double
        a = 4
        Dim b As Double
        b = 3.9

        ' With a = 4 and b = 3.9 the four checks give True, False, False, True.
        If (FuzzyLessThan(b, a)) Then
            b = b
        End If

        If (FuzzyLessThan(a, b)) Then
            b = b
        End If

        If (FuzzyGreaterThan(b, a)) Then
            b = b
        End If

        If (FuzzyGreaterThan(a, b)) Then
            b = b
        End If


        ' Now the difference is 0.000001, inside the tolerance, so all four checks below give
        ' False.
        b = 4.000001

        If (FuzzyLessThan(b, a)) Then
            b = b
        End If

        If (FuzzyLessThan(a, b)) Then
            b = b
        End If

        If (FuzzyGreaterThan(b, a)) Then
            b = b
        End If

        If (FuzzyGreaterThan(a, b)) Then
            b = b
        End If
    End Sub

    ''' <summary>
    ''' Keeps the class from being instantiated outside itself, so its Shared members are called
    ''' through the class name.
    ''' </summary>
    Private Sub New()

    End Sub
End Class
