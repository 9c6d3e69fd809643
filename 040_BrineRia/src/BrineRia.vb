' Builds a corridor cross-section of a barrier wall standing on a footing.
' GetInputParametersImplement and GetLogicalNamesImplement register the side, insertion point,
' wall type, finish grade height, code strings and a finish-grade elevation target. DrawImplement
' reads these back on each evaluation and adds points, links and one closed shape to the corridor
' state. It chooses one of six outlines from WallType (1, 2, or any other value) and
' InsertionPoint (1 or any other value), and mirrors every horizontal step for Side 1 through a
' sign factor. For wall types other than 1, outside layout mode it takes the vertical gap between
' the origin and the target and uses it to place the back-face break or the whole section,
' recording a corridor error when the gap is out of range. All branches share the dimension
' fields; wall type 2 overwrites FootingWidth and FrontLegWidth before BackDistance is derived
' from them.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.ApplicationServices
Imports PELTELINSubAssemblyUtilities

''' <summary>
''' Parameter registration chains to the SATemplate base first and then adds this subassembly's own
''' entries; DrawImplement does all its drawing itself.
''' </summary>
Public Class BrineRia
    Inherits PELTELINSubAssemblyUtilities.SATemplate

#Region "Geometry and Code Parameters"

    ''' <summary>
    ''' Side 0 gives positive offsets. InsertionPoint 0 and WallType 0 select the branches that are
    ''' taken for any value other than 1 (and, for WallType, other than 2).
    ''' </summary>
    Private Const SideDefault As Integer = 0
    Private Const InsertionPointDefault As Integer = 0
    Private Const WallTypeDefault As Integer = 0
    ''' <summary>
    ''' Each code default is appended after the text the user types, so every point, link and shape
    ''' carries the Barrier code even when a custom code is entered.
    ''' </summary>
    Private PointCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Private TopLinkCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    ''' <summary>
    ''' This default is comma-joined like the other code strings, all of which DrawImplement passes
    ''' to FormatCodes with "," as the separator.
    ''' </summary>
    Private BottomLinkCodeDefault As String = CodesSpecific.Codes.Barrier.Code + "," + CodesSpecific.Codes.Datum.Code
    Private BarrierShapeCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    ''' <summary>
    ''' LinkCodeDefault has no matching input parameter. The back, footing-edge and front-leg links
    ''' use it alone, so typed codes never reach those links.
    ''' </summary>
    Private LinkCodeDefault As String = CodesSpecific.Codes.Barrier.Code


    ''' <summary>
    ''' Only wall type 1 uses this value. There the footing top sits 4.0 below the barrier top,
    ''' which is 32/12 - 4.0 = -4/3 relative to the origin when InsertionPoint is not 1.
    ''' </summary>
    Private Const BackBarrierHeight As Double = 4.0
    ''' <summary>
    ''' This is how far the footing projects in front of the barrier face. It is not a constant
    ''' because wall type 2 sets it to 0. With the default 1.0 the footing starts at offset -1.0
    ''' when Signs is +1.
    ''' </summary>
    Private FrontLegWidth As Double = 1.0
    ''' <summary>
    ''' The front-face steps 5/12 + 3/16 + TopBarrierWidth (20/48 + 9/48 + 31/48 = 60/48) add up to
    ''' this same 1.25. The back face drawn at that offset therefore matches the BarrierWidth used
    ''' in BackDistance.
    ''' </summary>
    Private Const BarrierWidth As Double = 1.25
    Private Const TopBarrierWidth As Double = 31.0 / 48
    Private Const FootingDepth As Double = 1.0
    ''' <summary>
    ''' Gives a default Daylight of 2.333 - 2.0 = 0.333. That value reaches the geometry only in
    ''' layout mode, because outside it Daylight is replaced by the target result.
    ''' </summary>
    Private Const FinishGradeHeightDefault As Double = 2.333
    ''' <summary>
    ''' DrawImplement changes this to 2.25 for wall type 2. BackDistance = FootingWidth -
    ''' (BarrierWidth + FrontLegWidth) is 3.25 - 2.25 = 1.0 with these values, and 2.25 - 1.25 = 1.0
    ''' for wall type 2.
    ''' </summary>
    Private FootingWidth As Double = 3.25

#End Region

#Region "XML Input/Output Parameters"

    ''' <summary>
    ''' Registers the inputs with their defaults after the base class adds its own. The names are
    ''' the keys DrawImplement reads back, so renaming one means changing both places.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        MyBase.GetInputParametersImplement(corridorState)
        Dim daDoubleParams As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim daLongParams As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim daParamStringCollection As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        ' This is the only double input. It affects the drawing only in layout mode, and only for
        ' wall types other than 1.
        daDoubleParams.Add("FinishGradeHeight", FinishGradeHeightDefault)

        ' WallType 1 and 2 select their own outlines, and every other value draws the default
        ' wall. Side 1 mirrors the offsets, and InsertionPoint 1 moves the origin to the back
        ' face.
        daLongParams.Add("Side", SideDefault)
        daLongParams.Add("InsertionPoint", InsertionPointDefault)
        daLongParams.Add("WallType", WallTypeDefault)

        ' Each string holds a comma-separated code list, and DrawImplement appends the matching
        ' default to it.
        daParamStringCollection.Add("PointCode", PointCodeDefault)
        daParamStringCollection.Add("TopLinkCode", TopLinkCodeDefault)
        daParamStringCollection.Add("BottomLinkCode", BottomLinkCodeDefault)
        daParamStringCollection.Add("ShapeCode", BarrierShapeCodeDefault)

    End Sub
    ''' <summary>
    ''' Adds the FinishGradeElevation elevation target so the user can attach one. DrawImplement
    ''' looks it up by the same name and carries on when it is absent.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        MyBase.GetLogicalNamesImplement(corridorState)
        Dim oLongParam As Autodesk.Civil.Runtime.ParamLong
        Dim daLongParams As Autodesk.Civil.Runtime.ParamLongCollection = _
               corridorState.ParamsLong
        oLongParam = daLongParams.Add("FinishGradeElevation", ParamLogicalNameType.ElevationTarget)
        ' Only the label shown to the user changes; the lookup key stays FinishGradeElevation.
        oLongParam.DisplayName = "Outbound Wall Connection"

    End Sub

    'The DrawImplement() method is used for visualization & output and is provided for 
    ' maximum legacy support
    Protected Overrides Sub DrawImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        Dim Daylight As Double   'daylight is negative when in cutting condition and positive when in filling
        Dim BackDistance As Double
        Dim FinishGradeHeight As Double
        ' Signs is +1 or -1 and multiplies every horizontal step, so Side 1 produces the mirror
        ' image about offset 0.
        Dim Signs As Integer

        Dim daLongs As ParamLongCollection = corridorState.ParamsLong
        Dim daDoubles As ParamDoubleCollection = corridorState.ParamsDouble
        Dim daStrings As ParamStringCollection = corridorState.ParamsString
        Dim oPoints As PointCollection = corridorState.Points
        Dim oLinks As LinkCollection = corridorState.Links
        Dim oShapes As ShapeCollection = corridorState.Shapes

        Dim side As Long
        ' Each lookup is wrapped so that any exception falls back to the default registered in
        ' GetInputParametersImplement.
        Try
            side = daLongs.Value("Side")
        Catch
            side = 0
        End Try

        ' Only Side = 1 flips the direction; 0 and any other value keep offsets positive.
        Signs = 1
        If side = 1 Then Signs = -1

        Dim iInsertionPoint As Long
        Try
            iInsertionPoint = daLongs.Value("InsertionPoint")
        Catch
            iInsertionPoint = 0
        End Try

        Dim iWallType As Integer
        Try
            iWallType = daLongs.Value("WallType")
        Catch ix As Exception
            iWallType = 0
        End Try

        ' Wall type 2 has no front leg and a 2.25 footing, so the footing's front edge lines up
        ' with offset 0. This must run before BackDistance is computed further down.
        If iWallType = 2 Then
            FootingWidth = 2.25
            FrontLegWidth = 0
        End If

        ' Falls back to 2.333 when the lookup throws.
        Try
            FinishGradeHeight = daDoubles.Value("FinishGradeHeight")
        Catch ix As Exception
            FinishGradeHeight = FinishGradeHeightDefault
        End Try

        Dim PointCodeString As String
        Dim TopLinkCodeString As String
        Dim BottomLinkCodeString As String
        Dim ShapeCodeString As String

        ' The typed codes come first and the default follows. For example, a PointCode of "X"
        ' becomes "X," followed by the Barrier code. If the lookup throws, only the default is
        ' used.
        Try
            PointCodeString = daStrings.Value("PointCode") + "," + PointCodeDefault
        Catch
            PointCodeString = PointCodeDefault
        End Try

        Try
            TopLinkCodeString = daStrings.Value("TopLinkCode") + "," + TopLinkCodeDefault
        Catch
            TopLinkCodeString = TopLinkCodeDefault
        End Try

        Try
            BottomLinkCodeString = daStrings.Value("BottomLinkCode") + "," + BottomLinkCodeDefault
        Catch
            BottomLinkCodeString = BottomLinkCodeDefault
        End Try

        Try
            ShapeCodeString = daStrings.Value("ShapeCode") + "," + BarrierShapeCodeDefault
        Catch
            ShapeCodeString = BarrierShapeCodeDefault
        End Try

        ' Point 5 on the back face is drawn at elevation -Daylight. The default 2.333 - 2.0 =
        ' 0.333 places it at -0.333, above the footing top at -2.0.
        Daylight = FinishGradeHeight - 2.0
        ' This is the horizontal run of footing behind the barrier's back face. It is 1.0 with
        ' both the default dimensions and those of wall type 2.
        BackDistance = FootingWidth - (BarrierWidth + FrontLegWidth)

        ' Wall types other than 1 and 2 land here. Like wall type 2, this branch may read the
        ' elevation target; wall type 1 never does.
        If iWallType <> 1 AndAlso iWallType <> 2 Then

            ' In layout mode this stays 0 and Daylight keeps its FinishGradeHeight value. Outside
            ' layout mode, a missing target or a failing query also leaves it at 0, and that 0 is
            ' then copied into Daylight.
            Dim TargetDaylight As Double

            'Set the Daylight Automatically if there is an elevation target available

            If corridorState.Mode <> CorridorMode.Layout Then

                ' The working database's transaction manager is used to open the alignment
                ' read-only.
                Dim currentDb As Database = HostApplicationServices.WorkingDatabase
                Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = currentDb.TransactionManager
                ' GetAlignmentAndOrigin fills this with the station and elevation that serve below
                ' as the reference for the target difference.
                Dim AlnAndStartStaOff As New PointInMem
                Dim ElevationParams As Autodesk.Civil.Runtime.ParamElevationTargetCollection = corridorState.ParamsElevationTarget
                Dim AlnID As ObjectId
                Dim AlignmentEntity As Alignment

                'Get the Alignment Parameter and ElevationTarget

                FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, AlnID, AlnAndStartStaOff)
                ' GetObject is called with openErased false and forceOpenOnLockedLayer true.
                AlignmentEntity = CType(tm.GetObject(AlnID, OpenMode.ForRead, False, True), Alignment)

                Dim ETgtFGElevation As SlopeElevationTarget = Nothing

                ' A failed lookup and a failed elevation query are both swallowed, leaving
                ' TargetDaylight at 0.
                Try
                    ETgtFGElevation = ElevationParams.Value("FinishGradeElevation")
                    If Not (ETgtFGElevation Is Nothing) Then
                        'ETgtFGElevation.GetElevation returns the absolute elevation so subtract 
                        'the paramters elevation.
                        Try
                            ' For the default insertion, TargetDaylight is origin minus target. A
                            ' target 0.5 below the origin gives +0.5, so point 5 is drawn at -0.5,
                            ' exactly at the target elevation.
                            If iInsertionPoint <> 1 Then
                                TargetDaylight = AlnAndStartStaOff.Elevation - ETgtFGElevation.GetElevation(AlnID, AlnAndStartStaOff.Station, CType(side, AlignmentSide))
                            Else
                                ' With InsertionPoint 1 the difference is reversed to target minus
                                ' origin. A target 0.5 above the origin gives +0.5, and point 7
                                ' (the base of the barrier front) is later drawn at that
                                ' elevation.
                                TargetDaylight = ETgtFGElevation.GetElevation(AlnID, AlnAndStartStaOff.Station, CType(side, AlignmentSide)) - AlnAndStartStaOff.Elevation
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch exC As Exception

                End Try

                ' Outside layout mode this replaces the FinishGradeHeight-based value even when no
                ' target was found.
                Daylight = TargetDaylight

            End If

            ' Twelve points and twelve links (indices 0 to 11) make one closed loop for the shape.
            Dim oPointsArray(11) As Point
            Dim oLinksArray(11) As Link
            Dim oShape As Autodesk.Civil.DatabaseServices.Shape

            If iInsertionPoint <> 1 Then
                ' The check uses TargetDaylight, so in layout mode (value 0) it never fires.
                ' Outside layout mode, a value below -2.0 or above 32/12 records a corridor error,
                ' but the section is still drawn. 32/12 is the barrier top's height above point 0:
                ' 1/4 + 7/12 + 22/12.
                If TargetDaylight < -2.0 Or TargetDaylight > 32.0 / 12.0 Then

                    FDOTSAUtilities.RecordError(corridorState, CType(&H80040001, CorridorError),
                                                      "Finish Grade Elevation target either above back of wall or below top of slab",
                                                      corridorState.CurrentSubassemblyName)

                End If

                ' Each point is placed relative to earlier ones, starting at the origin (0,0) at
                ' the bottom of the barrier front and climbing the front face.
                oPointsArray(0) = oPoints.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(1) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(0).Elevation + 1.0 / 4.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' The front face rises 1/4, then steps 5/12 out and 7/12 up, then 3/16 out and
                ' 22/12 up, reaching elevation 32/12 at offset 29/48 (times Signs).
                oPointsArray(2) = oPoints.Add(oPointsArray(1).Offset + 5.0 / 12.0 * Signs, oPointsArray(1).Elevation + 7.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(3) = oPoints.Add(oPointsArray(2).Offset + 3.0 / 16 * Signs, oPointsArray(2).Elevation + 22.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' The level top, TopBarrierWidth wide, ends at offset 29/48 + 31/48 = 1.25, which
                ' equals BarrierWidth.
                oPointsArray(4) = oPoints.Add(oPointsArray(3).Offset + TopBarrierWidth * Signs, oPointsArray(3).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Point 5 takes an absolute elevation rather than a step from point 4, so the back
                ' face is split at -Daylight.
                oPointsArray(5) = oPoints.Add(oPointsArray(4).Offset, -Daylight, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Point 6 is fixed 2.0 below the origin. This is the footing top for this wall
                ' type, whatever Daylight is.
                oPointsArray(6) = oPoints.Add(oPointsArray(5).Offset, oPointsArray(0).Elevation - 2.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Point 7 is measured from the back face's offset, BackDistance further out: 1.25
                ' + 1.0 = 2.25 with the default dimensions.
                oPointsArray(7) = oPoints.Add(oPointsArray(5).Offset + BackDistance * Signs, oPointsArray(6).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(8) = oPoints.Add(oPointsArray(7).Offset, oPointsArray(7).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Stepping back by FootingWidth lands at 2.25 - 3.25 = -1.0 for Signs = +1. That
                ' puts the footing edge FrontLegWidth in front of the origin.
                oPointsArray(9) = oPoints.Add(oPointsArray(8).Offset - FootingWidth * Signs, oPointsArray(8).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(10) = oPoints.Add(oPointsArray(9).Offset, oPointsArray(9).Elevation + 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Point 11 returns to offset 0 at the footing-top elevation, so link 11 up to
                ' point 0 forms the front face below the origin.
                oPointsArray(11) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(6).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))

                ' Links follow the point order, so each link's index equals its start point. The
                ' first five links (front face and top) use TopLinkCodeString.
                oLinksArray(0) = oLinks.Add(oPointsArray(0), oPointsArray(1), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(1) = oLinks.Add(oPointsArray(1), oPointsArray(2), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(2) = oLinks.Add(oPointsArray(2), oPointsArray(3), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(3) = oLinks.Add(oPointsArray(3), oPointsArray(4), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(4) = oLinks.Add(oPointsArray(4), oPointsArray(5), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                ' The lower back face, the footing heel and the front leg carry only
                ' LinkCodeDefault; only the footing underside uses BottomLinkCodeString.
                oLinksArray(5) = oLinks.Add(oPointsArray(5), oPointsArray(6), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(6) = oLinks.Add(oPointsArray(6), oPointsArray(7), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(7) = oLinks.Add(oPointsArray(7), oPointsArray(8), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                ' The footing underside carries the typed BottomLinkCode before its default, the
                ' Barrier and Datum codes together.
                oLinksArray(8) = oLinks.Add(oPointsArray(8), oPointsArray(9), FDOTSAUtilities.FormatCodes(BottomLinkCodeString, ","))
                oLinksArray(9) = oLinks.Add(oPointsArray(9), oPointsArray(10), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(10) = oLinks.Add(oPointsArray(10), oPointsArray(11), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(11) = oLinks.Add(oPointsArray(11), oPointsArray(0), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))

                ' All twelve links, in order, form the closed shape, which is coded with
                ' ShapeCodeString.
                oShape = oShapes.Add(oLinksArray, FDOTSAUtilities.FormatCodes(ShapeCodeString, ","))
            Else
                ' Same range check as for the other insertion point, although TargetDaylight here
                ' is measured as target minus origin.
                If TargetDaylight < -2.0 Or TargetDaylight > 32.0 / 12.0 Then

                    FDOTSAUtilities.RecordError(corridorState, CType(&H80040001, CorridorError),
                                                      "Finish Grade Elevation target either above back of wall or below top of slab",
                                                      corridorState.CurrentSubassemblyName)

                End If
                ' Here the outline starts on the back face and runs down it first. Horizontal
                ' steps use minus Signs, so the wall extends from the origin toward the opposite
                ' side compared with the other insertion point.
                oPointsArray(0) = oPoints.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Point 1 drops to TargetDaylight - 2.0. With the target level with the origin (0)
                ' that is -2.0, and the footing bottom at point 3 is one unit lower, at -3.0.
                oPointsArray(1) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(0).Elevation - (-TargetDaylight + 2.0), FDOTSAUtilities.FormatCodes(PointCodeString, ","))  'front leg
                ' The footing heel lies BackDistance behind the back face, at offset -1.0 for
                ' Signs = +1.
                oPointsArray(2) = oPoints.Add(oPointsArray(1).Offset - BackDistance * Signs, oPointsArray(1).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(3) = oPoints.Add(oPointsArray(2).Offset, oPointsArray(2).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' The full footing width brings the front edge to -1.0 + 3.25 = 2.25. Stepping
                ' back FrontLegWidth then brings point 6 to 1.25, the barrier front.
                oPointsArray(4) = oPoints.Add(oPointsArray(3).Offset + FootingWidth * Signs, oPointsArray(3).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(5) = oPoints.Add(oPointsArray(4).Offset, oPointsArray(4).Elevation + 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(6) = oPoints.Add(oPointsArray(5).Offset - FrontLegWidth * Signs, oPointsArray(5).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' Point 7 is 2.0 above the footing top, at TargetDaylight relative to the origin,
                ' which is the target elevation itself. The front-face steps from here match those
                ' of the other insertion point, in the reverse direction.
                oPointsArray(7) = oPoints.Add(oPointsArray(6).Offset, oPointsArray(6).Elevation + 2.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))                                     'wall pointcodes
                oPointsArray(8) = oPoints.Add(oPointsArray(7).Offset, oPointsArray(7).Elevation + 1.0 / 4.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(9) = oPoints.Add(oPointsArray(8).Offset - 5.0 / 12.0 * Signs, oPointsArray(8).Elevation + 7.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                oPointsArray(10) = oPoints.Add(oPointsArray(9).Offset - 3.0 / 16 * Signs, oPointsArray(9).Elevation + 22.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' The top edge steps back 29/48, and link 11 closes the loop from there to point
                ' 0.
                oPointsArray(11) = oPoints.Add(oPointsArray(10).Offset - 29.0 / 48 * Signs, oPointsArray(10).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                ' In this orientation the back and footing links come first with LinkCodeDefault.
                ' Link 3 (footing underside) gets BottomLinkCodeString, and links 7 to 11 (front
                ' face and top) get TopLinkCodeString.
                oLinksArray(0) = oLinks.Add(oPointsArray(0), oPointsArray(1), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(1) = oLinks.Add(oPointsArray(1), oPointsArray(2), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(2) = oLinks.Add(oPointsArray(2), oPointsArray(3), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(3) = oLinks.Add(oPointsArray(3), oPointsArray(4), FDOTSAUtilities.FormatCodes(BottomLinkCodeString, ","))
                oLinksArray(4) = oLinks.Add(oPointsArray(4), oPointsArray(5), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(5) = oLinks.Add(oPointsArray(5), oPointsArray(6), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(6) = oLinks.Add(oPointsArray(6), oPointsArray(7), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                oLinksArray(7) = oLinks.Add(oPointsArray(7), oPointsArray(8), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(8) = oLinks.Add(oPointsArray(8), oPointsArray(9), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(9) = oLinks.Add(oPointsArray(9), oPointsArray(10), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(10) = oLinks.Add(oPointsArray(10), oPointsArray(11), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oLinksArray(11) = oLinks.Add(oPointsArray(11), oPointsArray(0), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                oShape = oShapes.Add(oLinksArray, FDOTSAUtilities.FormatCodes(ShapeCodeString, ","))
            End If
        Else

            ' Wall type 1 ignores the elevation target and FinishGradeHeight. Its outline is
            ' fixed, with the footing top set by BackBarrierHeight.
            If iWallType = 1 Then

                ' Eleven points and links (indices 0 to 10). The back face is a single link
                ' because there is no split point on it.
                Dim oPointsArray(10) As Point
                Dim oLinksArray(10) As Link
                Dim oShape As Autodesk.Civil.DatabaseServices.Shape

                If iInsertionPoint <> 1 Then

                    oPointsArray(0) = oPoints.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(1) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(0).Elevation + 1.0 / 4.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(2) = oPoints.Add(oPointsArray(1).Offset + 5.0 / 12.0 * Signs, oPointsArray(1).Elevation + 7.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(3) = oPoints.Add(oPointsArray(2).Offset + 3.0 / 16 * Signs, oPointsArray(2).Elevation + 22.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(4) = oPoints.Add(oPointsArray(3).Offset + TopBarrierWidth * Signs, oPointsArray(3).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' Point 5 is 4.0 below the barrier top: 32/12 - 4.0 = -4/3 relative to the
                    ' origin.
                    oPointsArray(5) = oPoints.Add(oPointsArray(4).Offset, oPointsArray(4).Elevation - BackBarrierHeight, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' The footing heel is BackDistance behind the back face, at offset 2.25. The
                    ' footing then runs 1.0 deep to -7/3 and back FootingWidth to offset -1.0.
                    oPointsArray(6) = oPoints.Add(oPointsArray(5).Offset + BackDistance * Signs, oPointsArray(5).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(7) = oPoints.Add(oPointsArray(6).Offset, oPointsArray(6).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(8) = oPoints.Add(oPointsArray(7).Offset - FootingWidth * Signs, oPointsArray(7).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(9) = oPoints.Add(oPointsArray(8).Offset, oPointsArray(8).Elevation + 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' Point 10 returns to offset 0 at the footing top (-4/3), so link 10 up to
                    ' point 0 is the lower front face.
                    oPointsArray(10) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(5).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))

                    oLinksArray(0) = oLinks.Add(oPointsArray(0), oPointsArray(1), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(1) = oLinks.Add(oPointsArray(1), oPointsArray(2), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(2) = oLinks.Add(oPointsArray(2), oPointsArray(3), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(3) = oLinks.Add(oPointsArray(3), oPointsArray(4), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(4) = oLinks.Add(oPointsArray(4), oPointsArray(5), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(5) = oLinks.Add(oPointsArray(5), oPointsArray(6), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(6) = oLinks.Add(oPointsArray(6), oPointsArray(7), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    ' In this outline the footing underside is link 7, because the loop has one
                    ' point fewer than the default wall's.
                    oLinksArray(7) = oLinks.Add(oPointsArray(7), oPointsArray(8), FDOTSAUtilities.FormatCodes(BottomLinkCodeString, ","))
                    oLinksArray(8) = oLinks.Add(oPointsArray(8), oPointsArray(9), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(9) = oLinks.Add(oPointsArray(9), oPointsArray(10), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(10) = oLinks.Add(oPointsArray(10), oPointsArray(0), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))

                    oShape = oShapes.Add(oLinksArray, FDOTSAUtilities.FormatCodes(ShapeCodeString, ","))

                Else

                    ' Mirrored variant with the origin at the top of the back face; point 1 is
                    ' BackBarrierHeight (4.0) straight below it.
                    oPointsArray(0) = oPoints.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(1) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(0).Elevation - BackBarrierHeight, FDOTSAUtilities.FormatCodes(PointCodeString, ","))  'front leg
                    oPointsArray(2) = oPoints.Add(oPointsArray(1).Offset - BackDistance * Signs, oPointsArray(1).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(3) = oPoints.Add(oPointsArray(2).Offset, oPointsArray(2).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(4) = oPoints.Add(oPointsArray(3).Offset + FootingWidth * Signs, oPointsArray(3).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(5) = oPoints.Add(oPointsArray(4).Offset, oPointsArray(4).Elevation + 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(6) = oPoints.Add(oPointsArray(5).Offset - FrontLegWidth * Signs, oPointsArray(5).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' Rising 4/3 from the footing top at -4 gives -8/3, and the next 1/4 + 7/12
                    ' reach -11/6. Point 10 is placed at point 0's elevation (0), so the last
                    ' front-face step covers the remaining 22/12 and the total height stays 4.0.
                    oPointsArray(7) = oPoints.Add(oPointsArray(6).Offset, oPointsArray(6).Elevation + 4.0 / 3.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))  'wall pointcodes
                    oPointsArray(8) = oPoints.Add(oPointsArray(7).Offset, oPointsArray(7).Elevation + 1.0 / 4.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(9) = oPoints.Add(oPointsArray(8).Offset - 5.0 / 12.0 * Signs, oPointsArray(8).Elevation + 7.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' Point 10 ends at offset 5/12 + 3/16 + 31/48 - 5/12 - 3/16, i.e. 31/48 from
                    ' the origin. Link 10 back to point 0 is therefore the level barrier top.
                    oPointsArray(10) = oPoints.Add(oPointsArray(9).Offset - 3.0 / 16 * Signs, oPointsArray(0).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))

                    ' Codes follow the other InsertionPoint-1 outline: back and footing links get
                    ' the default, link 3 the bottom code, and links 7 to 10 the top code.
                    oLinksArray(0) = oLinks.Add(oPointsArray(0), oPointsArray(1), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(1) = oLinks.Add(oPointsArray(1), oPointsArray(2), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(2) = oLinks.Add(oPointsArray(2), oPointsArray(3), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(3) = oLinks.Add(oPointsArray(3), oPointsArray(4), FDOTSAUtilities.FormatCodes(BottomLinkCodeString, ","))
                    oLinksArray(4) = oLinks.Add(oPointsArray(4), oPointsArray(5), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(5) = oLinks.Add(oPointsArray(5), oPointsArray(6), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(6) = oLinks.Add(oPointsArray(6), oPointsArray(7), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(7) = oLinks.Add(oPointsArray(7), oPointsArray(8), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(8) = oLinks.Add(oPointsArray(8), oPointsArray(9), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(9) = oLinks.Add(oPointsArray(9), oPointsArray(10), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(10) = oLinks.Add(oPointsArray(10), oPointsArray(0), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))

                    oShape = oShapes.Add(oLinksArray, FDOTSAUtilities.FormatCodes(ShapeCodeString, ","))

                End If


            ElseIf iWallType = 2 Then

                ' Wall type 2 repeats the target lookup of the default wall, with the same sign
                ' conventions and the same fallback to 0.
                Dim TargetDaylight As Double

                'Set the Daylight Automatically if there is an elevation target available

                If corridorState.Mode <> CorridorMode.Layout Then

                    Dim currentDb As Database = HostApplicationServices.WorkingDatabase
                    Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = currentDb.TransactionManager
                    Dim AlnAndStartStaOff As New PointInMem
                    Dim ElevationParams As Autodesk.Civil.Runtime.ParamElevationTargetCollection = corridorState.ParamsElevationTarget
                    Dim AlnID As ObjectId
                    Dim AlignmentEntity As Alignment

                    'Get the Alignment Parameter and ElevationTarget

                    FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, AlnID, AlnAndStartStaOff)
                    AlignmentEntity = CType(tm.GetObject(AlnID, OpenMode.ForRead, False, True), Alignment)

                    ' Lookup and query failures are swallowed here as well, leaving TargetDaylight
                    ' at 0.
                    Dim ETgtFGElevation As SlopeElevationTarget = Nothing

                    Try
                        ETgtFGElevation = ElevationParams.Value("FinishGradeElevation")
                        If Not (ETgtFGElevation Is Nothing) Then
                            'ETgtFGElevation.GetElevation returns the absolute elevation so subtract 
                            'the paramters elevation.
                            Try
                                If iInsertionPoint <> 1 Then
                                    TargetDaylight = AlnAndStartStaOff.Elevation - ETgtFGElevation.GetElevation(AlnID, AlnAndStartStaOff.Station, CType(side, AlignmentSide))
                                Else
                                    TargetDaylight = ETgtFGElevation.GetElevation(AlnID, AlnAndStartStaOff.Station, CType(side, AlignmentSide)) - AlnAndStartStaOff.Elevation
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Catch exC As Exception

                    End Try

                    ' Outside layout mode this also replaces the FinishGradeHeight-based value,
                    ' whether or not a target was found.
                    Daylight = TargetDaylight

                End If

                ' Ten points and links. Without a front leg, the footing's front edge at offset 0
                ' joins point 0 directly.
                Dim oPointsArray(9) As Point
                Dim oLinksArray(9) As Link
                Dim oShape As Autodesk.Civil.DatabaseServices.Shape

                ' Because FootingWidth and FrontLegWidth were changed above, BackDistance is 2.25
                ' - 1.25 = 1.0 in both outlines of this wall type.
                If iInsertionPoint <> 1 Then
                    If TargetDaylight < -2.0 Or TargetDaylight > 32.0 / 12.0 Then

                        FDOTSAUtilities.RecordError(corridorState, CType(&H80040001, CorridorError),
                                                          "Finish Grade Elevation target either above back of wall or below top of slab",
                                                          corridorState.CurrentSubassemblyName)

                    End If

                    oPointsArray(0) = oPoints.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(1) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(0).Elevation + 1.0 / 4.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(2) = oPoints.Add(oPointsArray(1).Offset + 5.0 / 12.0 * Signs, oPointsArray(1).Elevation + 7.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(3) = oPoints.Add(oPointsArray(2).Offset + 3.0 / 16 * Signs, oPointsArray(2).Elevation + 22.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(4) = oPoints.Add(oPointsArray(3).Offset + TopBarrierWidth * Signs, oPointsArray(3).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' The back face is split at -Daylight, as in the default wall.
                    oPointsArray(5) = oPoints.Add(oPointsArray(4).Offset, -Daylight, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(6) = oPoints.Add(oPointsArray(5).Offset, oPointsArray(0).Elevation - 2.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(7) = oPoints.Add(oPointsArray(5).Offset + BackDistance * Signs, oPointsArray(6).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(8) = oPoints.Add(oPointsArray(7).Offset, oPointsArray(7).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' Stepping back 2.25 from the heel at 2.25 puts point 9 at offset 0 and
                    ' elevation -3.0, directly below point 0. Link 9 then closes the loop up the
                    ' front face.
                    oPointsArray(9) = oPoints.Add(oPointsArray(8).Offset - FootingWidth * Signs, oPointsArray(8).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))

                    oLinksArray(0) = oLinks.Add(oPointsArray(0), oPointsArray(1), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(1) = oLinks.Add(oPointsArray(1), oPointsArray(2), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(2) = oLinks.Add(oPointsArray(2), oPointsArray(3), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(3) = oLinks.Add(oPointsArray(3), oPointsArray(4), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(4) = oLinks.Add(oPointsArray(4), oPointsArray(5), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(5) = oLinks.Add(oPointsArray(5), oPointsArray(6), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(6) = oLinks.Add(oPointsArray(6), oPointsArray(7), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(7) = oLinks.Add(oPointsArray(7), oPointsArray(8), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(8) = oLinks.Add(oPointsArray(8), oPointsArray(9), FDOTSAUtilities.FormatCodes(BottomLinkCodeString, ","))
                    ' Link 8 is the footing underside here and the only link with
                    ' BottomLinkCodeString.
                    oLinksArray(9) = oLinks.Add(oPointsArray(9), oPointsArray(0), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))

                    oShape = oShapes.Add(oLinksArray, FDOTSAUtilities.FormatCodes(ShapeCodeString, ","))
                Else
                    If TargetDaylight < -2.0 Or TargetDaylight > 32.0 / 12.0 Then

                        FDOTSAUtilities.RecordError(corridorState, CType(&H80040001, CorridorError),
                                                          "Finish Grade Elevation target either above back of wall or below top of slab",
                                                          corridorState.CurrentSubassemblyName)

                    End If
                    oPointsArray(0) = oPoints.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' The origin is on the back face, as in the default wall's InsertionPoint-1
                    ' outline, and point 1 lies at TargetDaylight - 2.0.
                    oPointsArray(1) = oPoints.Add(oPointsArray(0).Offset, oPointsArray(0).Elevation - (-TargetDaylight + 2.0), FDOTSAUtilities.FormatCodes(PointCodeString, ","))  'front leg
                    oPointsArray(2) = oPoints.Add(oPointsArray(1).Offset - BackDistance * Signs, oPointsArray(1).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(3) = oPoints.Add(oPointsArray(2).Offset, oPointsArray(2).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' The footing front lands at -1.0 + 2.25 = 1.25, the barrier front, so no
                    ' front-leg step follows.
                    oPointsArray(4) = oPoints.Add(oPointsArray(3).Offset + FootingWidth * Signs, oPointsArray(3).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' Point 5 rises 2.0 from the footing top, to TargetDaylight - 1.0 relative to
                    ' the origin, and the front-face steps continue from there.
                    oPointsArray(5) = oPoints.Add(oPointsArray(4).Offset, oPointsArray(4).Elevation + 2.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))                                     'wall pointcodes
                    oPointsArray(6) = oPoints.Add(oPointsArray(5).Offset, oPointsArray(5).Elevation + 1.0 / 4.0, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(7) = oPoints.Add(oPointsArray(6).Offset - 5.0 / 12.0 * Signs, oPointsArray(6).Elevation + 7.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(8) = oPoints.Add(oPointsArray(7).Offset - 3.0 / 16 * Signs, oPointsArray(7).Elevation + 22.0 / 12, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    oPointsArray(9) = oPoints.Add(oPointsArray(8).Offset - 29.0 / 48 * Signs, oPointsArray(8).Elevation, FDOTSAUtilities.FormatCodes(PointCodeString, ","))
                    ' The back, heel and front links use LinkCodeDefault, link 3 is the footing
                    ' underside with BottomLinkCodeString, and links 7 to 9 along the front face
                    ' and top take TopLinkCodeString.
                    oLinksArray(0) = oLinks.Add(oPointsArray(0), oPointsArray(1), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(1) = oLinks.Add(oPointsArray(1), oPointsArray(2), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(2) = oLinks.Add(oPointsArray(2), oPointsArray(3), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(3) = oLinks.Add(oPointsArray(3), oPointsArray(4), FDOTSAUtilities.FormatCodes(BottomLinkCodeString, ","))
                    oLinksArray(4) = oLinks.Add(oPointsArray(4), oPointsArray(5), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(5) = oLinks.Add(oPointsArray(5), oPointsArray(6), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(6) = oLinks.Add(oPointsArray(6), oPointsArray(7), FDOTSAUtilities.FormatCodes(LinkCodeDefault, ","))
                    oLinksArray(7) = oLinks.Add(oPointsArray(7), oPointsArray(8), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(8) = oLinks.Add(oPointsArray(8), oPointsArray(9), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    oLinksArray(9) = oLinks.Add(oPointsArray(9), oPointsArray(0), FDOTSAUtilities.FormatCodes(TopLinkCodeString, ","))
                    ' The ten links, in point order, form the closed shape coded with
                    ' ShapeCodeString.
                    oShape = oShapes.Add(oLinksArray, FDOTSAUtilities.FormatCodes(ShapeCodeString, ","))

                End If

            End If
        End If


    End Sub
#End Region

End Class
