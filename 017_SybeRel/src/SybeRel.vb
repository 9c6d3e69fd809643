Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities

Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities

Public Class SybeRel
    Inherits SATemplate

    ' Default values
    Const SideDefault As Integer = 0
    Const InsertionPointDefault As Integer = 0

    Const IncludeCapDefault As Integer = 0
    Const IncludeSheetWallDefault As Integer = 0
    ''' <summary>
    ''' Lengths are in feet: the wall stands 5 feet, above the 8/3 of the barrier.
    ''' </summary>
    Const WallHeightDefault As Double = 5 ' default wall height
    Const WallTopThicknessDefault As Double = 31.0 / 48 ' default distance from wall face to top edge of cap
    Const FootingDepthDefault As Double = 1.5
    Const CapTopThicknessDefault As Double = 5 / 12 ' default top thickness of cap (5")
    Const CapBackHeightDefault As Double = 9 / 12 ' default height of cap
    Const CapBackThicknessDefault As Double = 0.5

    Const AttachedWallThicknessDefault As Double = 0.5 ' default thickness of attached wall (6")
    ''' <summary>
    ''' This is measured downward from points(1), not from the footing.
    ''' </summary>
    Const AttachedWallPenetrationDefault As Double = 8 ' default penetration of attached wall

    'Code Defaults
    Private ReadOnly PointCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Private ReadOnly BarrierLinkCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Private ReadOnly TopLinkCodeDefault As String = CodesSpecific.Codes.Top.Code
    Private ReadOnly BottomLinkCodeDefault As String = CodesSpecific.Codes.Datum.Code
    Private ReadOnly BarrierShapeCodeDefault As String = CodesSpecific.Codes.Barrier.Code

    Private ReadOnly AttachedWallPointCodeDefault As String = CodesSpecific.Codes.Wall.Code
    Private ReadOnly AttachedWallLinkCodeDefault As String = ""
    Private ReadOnly AttachedWallShapeCodeDefault As String = CodesSpecific.Codes.Wall.Code

    'private variables
    'corridorstate
    Dim corridorPoints As PointCollection
    Dim corridorLinks As LinkCollection
    Dim corridorShapes As ShapeCollection

    Dim wallHeight As Double

    'strings
    Dim pointCode As String
    Dim barrierLinkCode As String
    Dim topLinkCode As String
    Dim bottomLinkCode As String
    Dim barrierShapeCode As String

    Dim attachedWallPointCode As String
    Dim attachedWallLinkCode As String
    Dim attachedWallShapeCode As String

    'doubles
    Dim wallTopThickness As Double
    Dim FootingDepth As Double
    Dim capTopThickness As Double
    Dim capBackHeight As Double
    Dim capBackThickness As Double

    Dim attachedWallThickness As Double
    Dim attachedWallPenetration As Double

    ''' <summary>
    ''' This method adds groups and parameters to the corridorState during the IPV initialization and resolve.
    ''' </summary>
    ''' <param name="corridorState">object containing the state of the corridor at the current station</param>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        Dim parameters As ParamDoubleCollection = corridorState.ParamsDouble
        Dim longParameters As ParamLongCollection = corridorState.ParamsLong
        Dim stringParameters As ParamStringCollection = corridorState.ParamsString

        longParameters.Add("Side", SideDefault) ' Adding Side option.
        longParameters.Add("InsertionPoint", InsertionPointDefault)
        longParameters.Add("IncludeCap", IncludeCapDefault) ' Include cap is set to "No" by default
        longParameters.Add("IncludeSheetWall", IncludeSheetWallDefault) 'Include Sheet Pile Wall is set to "No" by default

        parameters.Add("WallHeight", WallHeightDefault)
        parameters.Add("WallTopThickness", WallTopThicknessDefault)
        parameters.Add("FootingDepth", FootingDepthDefault)
        parameters.Add("CapTopThickness", CapTopThicknessDefault)
        parameters.Add("CapBackHeight", CapBackHeightDefault)
        parameters.Add("CapBackThickness", CapBackThicknessDefault)

        parameters.Add("AttachedWallThickness", AttachedWallThicknessDefault)
        parameters.Add("AttachedWallPenetration", AttachedWallPenetrationDefault)

        stringParameters.Add("PointCode", PointCodeDefault)
        stringParameters.Add("TopLinkCode", TopLinkCodeDefault)
        stringParameters.Add("BarrierLinkCode", BarrierLinkCodeDefault)
        stringParameters.Add("BottomLinkCode", BottomLinkCodeDefault)
        stringParameters.Add("BarrierShapeCode", BarrierShapeCodeDefault)
        stringParameters.Add("AttachedWallPointCode", AttachedWallPointCodeDefault)
        stringParameters.Add("AttachedWallLinkCode", AttachedWallLinkCodeDefault)
        stringParameters.Add("AttachedWallShapeCode", AttachedWallShapeCodeDefault)

    End Sub

    ''' <summary>
    ''' this method is used to add logical names to the parameters
    ''' </summary>
    ''' <param name="corridorState">object containing the state of the corridor at the current station</param>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)

        MyBase.GetLogicalNamesImplement(corridorState)

        Dim longParameters As ParamLongCollection = corridorState.ParamsLong

        ' This registers the logical name under the same key that is read from
        ' ParamsElevationTarget in DrawImplement. Renaming one side means renaming the other.
        Dim wallTopControl As ParamLong = longParameters.Add("WallTopControlElevation", ParamLogicalNameType.ElevationTarget)
        wallTopControl.DisplayName = "Top of Wall Profile"

    End Sub

    ''' <summary>
    ''' This method draws the corridor feature lines for the corridor for every station
    ''' </summary>
    ''' <param name="corridorState"></param>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        'get references to the state collections
        Dim longParameters As ParamLongCollection = corridorState.ParamsLong
        Dim doubleParameters As ParamDoubleCollection = corridorState.ParamsDouble
        Dim stringParameters As ParamStringCollection = corridorState.ParamsString
        ' These fields must be set here before either draw method runs, because those methods add
        ' to them directly.
        corridorPoints = corridorState.Points
        corridorLinks = corridorState.Links
        corridorShapes = corridorState.Shapes

        'shared "override": get reference to the Output Elevation Targets collection
        Dim elevationParameters As ParamElevationTargetCollection = corridorState.ParamsElevationTarget

        Dim side As Integer
        'If side is 1 then set flip to -1 else set to 1
        Try
            side = longParameters.Value("Side")
        Catch
            side = SideDefault
        End Try

        Dim flip As Integer = 1

        ' Only a Side of 1 mirrors the section. Every offset is multiplied by flip, so any other
        ' value draws to the positive side.
        If (side = 1) Then
            flip = -1
        End If

        Dim InsertionPoint As Long
        Try
            InsertionPoint = longParameters.Value("InsertionPoint")
        Catch e As Exception
            InsertionPoint = InsertionPointDefault
        End Try

        Dim includeCap As Long
        Try
            includeCap = longParameters.Value("IncludeCap")
        Catch e As Exception
            includeCap = IncludeCapDefault
        End Try

        Dim includeSheetPileWall As Long
        Try
            includeSheetPileWall = longParameters.Value("IncludeSheetWall")
        Catch e As Exception
            includeSheetPileWall = IncludeSheetWallDefault
        End Try

        ' wallHeight is read again at every station. Without this, a height clamped to the profile
        ' at one station would carry over into the next.
        Try
            wallHeight = doubleParameters.Value("WallHeight")
        Catch e As Exception
            wallHeight = WallHeightDefault
        End Try

        Try
            wallTopThickness = doubleParameters.Value("WallTopThickness")
        Catch e As Exception
            wallTopThickness = WallTopThicknessDefault
        End Try

        Try
            FootingDepth = doubleParameters.Value("FootingDepth")
        Catch e As Exception
            FootingDepth = FootingDepthDefault
        End Try

        Try
            capTopThickness = doubleParameters.Value("CapTopThickness")
        Catch e As Exception
            capTopThickness = CapTopThicknessDefault
        End Try

        Try
            capBackHeight = doubleParameters.Value("CapBackHeight")
        Catch e As Exception
            capBackHeight = CapBackHeightDefault

        End Try

        Try
            capBackThickness = doubleParameters.Value("CapBackThickness")
        Catch e As Exception
            capBackThickness = CapBackThicknessDefault
        End Try

        Try
            attachedWallThickness = doubleParameters.Value("AttachedWallThickness")
        Catch e As Exception
            attachedWallThickness = AttachedWallThicknessDefault
        End Try

        Try
            attachedWallPenetration = doubleParameters.Value("AttachedWallPenetration")
        Catch e As Exception
            attachedWallPenetration = AttachedWallPenetrationDefault
        End Try

        Try
            pointCode = stringParameters.Value("PointCode")
        Catch
            pointCode = PointCodeDefault
        End Try

        Try
            barrierLinkCode = stringParameters.Value("BarrierLinkCode")
        Catch
            barrierLinkCode = BarrierLinkCodeDefault
        End Try

        Try
            topLinkCode = stringParameters.Value("TopLinkCode")
        Catch
            topLinkCode = TopLinkCodeDefault
        End Try

        Try
            bottomLinkCode = stringParameters.Value("BottomLinkCode")
        Catch
            bottomLinkCode = BottomLinkCodeDefault
        End Try

        Try
            ' The default barrier code is always appended, so the shape carries it even when the
            ' user enters a different code. If the read fails, only the default is used.
            barrierShapeCode = stringParameters.Value("BarrierShapeCode") & "," & BarrierShapeCodeDefault
        Catch
            barrierShapeCode = BarrierShapeCodeDefault
        End Try

        Try
            attachedWallPointCode = stringParameters.Value("AttachedWallPointCode")
        Catch
            attachedWallPointCode = AttachedWallPointCodeDefault
        End Try

        Try
            attachedWallLinkCode = stringParameters.Value("AttachedWallLinkCode")
        Catch
            attachedWallLinkCode = AttachedWallLinkCodeDefault
        End Try

        Try
            attachedWallShapeCode = stringParameters.Value("AttachedWallShapeCode")
        Catch
            attachedWallShapeCode = AttachedWallShapeCodeDefault
        End Try

        ' This is the lower limit for wallHeight in the profile clamp. The same value is
        ' subtracted from wallHeight when the back of the wall is raised.
        Dim baseBarrierHeight As Double = 8 / 3
        Dim receiverCorridorPoint As New PointInMem
        Dim wallTopElevationDefault As Double = 0

        ' In Layout mode the profile is not consulted, so the entered wallHeight is drawn as is.
        If corridorState.Mode <> CorridorMode.Layout Then
            Dim labelAlignment As Autodesk.AutoCAD.DatabaseServices.ObjectId
            ' The elevation used as the insertion height below comes from receiverCorridorPoint
            ' after this call.
            FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, labelAlignment, receiverCorridorPoint)

            Dim bSetWallTop As Boolean = False
            'get target control value from Corridor Parameters
            Dim targetTop As SlopeElevationTarget = Nothing
            Try ' Trying to get target
                ' A missing target leaves targetTop as Nothing, and the wall keeps its entered
                ' height.
                targetTop = elevationParameters.Value("WallTopControlElevation")
            Catch ex As Exception
                'if it doesn't exist default to false
            End Try
            If (Not (targetTop Is Nothing)) Then 'if Target Exists

                Try
                    ' If the elevation cannot be read here, bSetWallTop stays False, so this
                    ' station gets neither a clamp nor a warning.
                    wallTopElevationDefault = targetTop.GetElevation(labelAlignment, corridorState.CurrentStation)
                    bSetWallTop = True ' This means we were able to get the elevation from the Top of Wall Profile
                Catch ex As Exception
                    'alignment or profile probably went away
                End Try


            End If
            'Adjust Wall Top Elevation only if the wall Top elevation exists at this station
            If (bSetWallTop) Then
                'Get the value from the elevation target. 
                Dim heightOfWall As Double = wallTopElevationDefault - receiverCorridorPoint.Elevation 'How tall do we want the wall to be from the insertion point? 
                ' The profile can only lower the wall, never raise it, and never below the floor
                ' of 8/3. For example, with wallHeight 5: a profile 4 above the insertion gives 4,
                ' a profile 2 above gives 2.6668, and a profile 6 above leaves 5.
                If (heightOfWall > 0) Then
                    If (heightOfWall < wallHeight) Then
                        If (heightOfWall > baseBarrierHeight) Then
                            wallHeight = heightOfWall
                        Else
                            wallHeight = baseBarrierHeight + 0.0001 'just a little bit higher than the lower limit of wall height which is 8/3
                        End If


                    End If
                Else
                    'The user decides what to do in the layout; just record the warning.
                    RecordWarning(corridorState, CType(-2147221485, CorridorError), "Top of Wall profile is below insertion profile", corridorState.CurrentSubassemblyName)
                End If
            End If


        End If

        ' With the default IncludeCap of 0, the plain outline (DrawWithoutCap) is drawn. Only the
        ' capped branch passes includeSheetPileWall on.
        If includeCap <> 0 Then
            DrawWithCap(InsertionPoint, baseBarrierHeight, flip, includeSheetPileWall)
        Else
            DrawWithoutCap(InsertionPoint, baseBarrierHeight, flip)
        End If
    End Sub

    ''' <summary>
    ''' Draw subassembly as presented in the first design of the PELTELIN barrier wall
    ''' </summary>
    ''' <param name="insertion"></param>
    ''' <param name="baseBarrierHeight"></param>
    ''' <param name="flip"></param>
    ''' <param name="includePileWall"></param>
    Private Sub DrawWithCap(insertion As Long, baseBarrierHeight As Double, flip As Integer, includePileWall As Long)

        ' VB array bounds are upper indexes, so these hold 13 points and 13 links, indexes 0 to
        ' 12. Each one is filled before the shape is added.
        Dim points(12) As Point
        Dim links(12) As Link

        If insertion = 0 Then
            'Create the bottom left points
            points(0) = corridorPoints.Add(0, 0, FormatCodes(pointCode, ","))
            points(1) = corridorPoints.Add(points(0).Offset, points(0).Elevation + (1 / 4), FormatCodes(pointCode, ","))

            'Create the front of the barrier
            points(2) = corridorPoints.Add(points(1).Offset + (5 / 12) * flip, points(1).Elevation + (7 / 12), FormatCodes(pointCode, ","))
            points(3) = corridorPoints.Add(points(2).Offset + (3 / 16) * flip, points(2).Elevation + FootingDepthDefault, FormatCodes(pointCode, ","))

            'Create the back of the barrier wall
            points(4) = corridorPoints.Add(points(3).Offset, points(3).Elevation + (wallHeight - baseBarrierHeight), FormatCodes(pointCode, ","))
            ' The top spans the wall, the attached wall and the cap back. With defaults this is
            ' 31/48 + 0.5 + 0.5 ≈ 1.646.
            points(5) = corridorPoints.Add(points(4).Offset + (wallTopThickness + attachedWallThickness + capBackThickness) * flip, points(4).Elevation, FormatCodes(pointCode, ","))

            'Create the back cap of the barrier
            points(6) = corridorPoints.Add(points(5).Offset, points(5).Elevation - capBackHeight, FormatCodes(pointCode, ","))
            points(7) = corridorPoints.Add(points(6).Offset - capBackThickness * flip, points(6).Elevation, FormatCodes(pointCode, ","))
            points(8) = corridorPoints.Add(points(7).Offset, points(7).Elevation + (capBackHeight - capTopThickness), FormatCodes(pointCode, ","))

            'Create the attached wall points
            points(9) = corridorPoints.Add(points(8).Offset - attachedWallThickness / 2 * flip, points(8).Elevation, FormatCodes(pointCode, ","))
            points(10) = corridorPoints.Add(points(9).Offset - attachedWallThickness / 2 * flip, points(9).Elevation, FormatCodes(pointCode, ","))

            'Complete the bottom of the barrier
            points(11) = corridorPoints.Add(points(10).Offset, points(0).Elevation - FootingDepth, FormatCodes(pointCode, ","))
            points(12) = corridorPoints.Add(points(0).Offset, points(11).Elevation, FormatCodes(pointCode, ","))

            'Create links
            links(0) = corridorLinks.Add(points(0), points(1), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(1) = corridorLinks.Add(points(1), points(2), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(2) = corridorLinks.Add(points(2), points(3), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(3) = corridorLinks.Add(points(3), points(4), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(4) = corridorLinks.Add(points(4), points(5), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(5) = corridorLinks.Add(points(5), points(6), FormatCodes(barrierLinkCode, ","))
            ' The underside of the cap is coded as a bottom link, the same as the footing bottom.
            links(6) = corridorLinks.Add(points(6), points(7), FormatCodes(barrierLinkCode & "," & bottomLinkCode, ","))
            links(7) = corridorLinks.Add(points(7), points(8), FormatCodes(barrierLinkCode, ","))
            links(8) = corridorLinks.Add(points(8), points(9), FormatCodes(barrierLinkCode, ","))
            links(9) = corridorLinks.Add(points(9), points(10), FormatCodes(barrierLinkCode, ","))
            links(10) = corridorLinks.Add(points(10), points(11), FormatCodes(barrierLinkCode, ","))
            links(11) = corridorLinks.Add(points(11), points(12), FormatCodes(barrierLinkCode & "," & bottomLinkCode, ","))
            links(12) = corridorLinks.Add(points(12), points(0), FormatCodes(barrierLinkCode, ","))

            corridorShapes.Add(links, FormatCodes(barrierShapeCode, ","))

            ' A value of 0 leaves out the pile wall, so the default omits it.
            If includePileWall <> 0 Then
                Dim pilePoints(3) As Point
                Dim pileLinks(3) As Link
                'Create the attached wall points
                pilePoints(0) = corridorPoints.Add(points(8).Offset, points(8).Elevation, FormatCodes(attachedWallPointCode, ","))
                pilePoints(1) = corridorPoints.Add(points(10).Offset, points(10).Elevation, FormatCodes(attachedWallPointCode, ","))
                ' The depth is taken from points(1), not from the footing. With defaults that is
                ' 0.25 - 8 = -7.75.
                pilePoints(2) = corridorPoints.Add(pilePoints(1).Offset, points(1).Elevation - attachedWallPenetration, FormatCodes(attachedWallPointCode, ","))
                pilePoints(3) = corridorPoints.Add(pilePoints(0).Offset, pilePoints(2).Elevation, FormatCodes(attachedWallPointCode, ","))

                ' The default attached wall link code is an empty string, which adds no code.
                pileLinks(0) = corridorLinks.Add(pilePoints(0), pilePoints(1), attachedWallLinkCode)
                pileLinks(1) = corridorLinks.Add(pilePoints(1), pilePoints(2), attachedWallLinkCode)
                ' Only the lowest pile link gets the bottom code.
                pileLinks(2) = corridorLinks.Add(pilePoints(2), pilePoints(3), FormatCodes(attachedWallLinkCode & "," & bottomLinkCode, ","))
                pileLinks(3) = corridorLinks.Add(pilePoints(3), pilePoints(0), attachedWallLinkCode)

                corridorShapes.Add(pileLinks, attachedWallShapeCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draw subassembly as presented in the second design of the PELTELIN barrier wall
    ''' </summary>
    ''' <param name="insertion"></param>
    ''' <param name="baseBarrierHeight"></param>
    ''' <param name="flip"></param>
    Private Sub DrawWithoutCap(insertion As Long, baseBarrierHeight As Double, flip As Integer)

        Dim points(7) As Point
        Dim links(7) As Link

        If insertion = 0 Then
            'Create the bottom left points
            points(0) = corridorPoints.Add(0, 0, FormatCodes(pointCode, ","))
            points(1) = corridorPoints.Add(points(0).Offset, points(0).Elevation + (1 / 4), FormatCodes(pointCode, ","))

            'Create the front of the barrier
            points(2) = corridorPoints.Add(points(1).Offset + (5 / 12) * flip, points(1).Elevation + (7 / 12), FormatCodes(pointCode, ","))
            points(3) = corridorPoints.Add(points(2).Offset + (3 / 16) * flip, points(2).Elevation + FootingDepthDefault, FormatCodes(pointCode, ","))

            'Create the back of the barrier wall
            points(4) = corridorPoints.Add(points(3).Offset, points(3).Elevation + (wallHeight - baseBarrierHeight), FormatCodes(pointCode, ","))
            ' Without the cap, the top is only wallTopThickness wide. With the default that is
            ' 31/48 ≈ 0.646.
            points(5) = corridorPoints.Add(points(4).Offset + wallTopThickness * flip, points(4).Elevation, FormatCodes(pointCode, ","))

            'Complete the bottom of the barrier
            points(6) = corridorPoints.Add(points(5).Offset, points(0).Elevation - FootingDepth, FormatCodes(pointCode, ","))
            points(7) = corridorPoints.Add(points(0).Offset, points(6).Elevation, FormatCodes(pointCode, ","))

            'Create links
            links(0) = corridorLinks.Add(points(0), points(1), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(1) = corridorLinks.Add(points(1), points(2), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(2) = corridorLinks.Add(points(2), points(3), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(3) = corridorLinks.Add(points(3), points(4), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(4) = corridorLinks.Add(points(4), points(5), FormatCodes(barrierLinkCode & "," & topLinkCode, ","))
            links(5) = corridorLinks.Add(points(5), points(6), FormatCodes(barrierLinkCode, ","))
            links(6) = corridorLinks.Add(points(6), points(7), FormatCodes(barrierLinkCode & "," & bottomLinkCode, ","))
            links(7) = corridorLinks.Add(points(7), points(0), FormatCodes(barrierLinkCode, ","))

            corridorShapes.Add(links, FormatCodes(barrierShapeCode, ","))
        End If

    End Sub
End Class
