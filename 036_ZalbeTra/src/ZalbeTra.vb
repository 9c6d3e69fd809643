' Civil 3D subassembly that draws the cross-section of a barrier wall, plus an optional footing
' under it, into the corridor's point, link and shape collections. GetInputParametersImplement
' registers the integer option selectors, the insertion offset and the six code strings.
' DrawImplement reads them back by the same keys and uses a default whenever a lookup throws. It
' then builds a closed 13-point barrier outline whose base corners are CalcWidth apart, then one
' of three footing outlines starting from barrier point 0. Every horizontal step is multiplied by
' dirMult, so Side = 1 mirrors the whole drawing about the insertion offset.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities
Public Class ZalbeTra
    Inherits SATemplate

#Region "Command groups"

#End Region

#Region "Constants"
    ''' <summary>
    ''' Integer option defaults. With 0 for each, Side keeps positive offsets, InsertionPoint uses
    ''' the first barrier layout, WallHeight gives an 8.0 wall, FootingType draws no footing and
    ''' LLip is off.
    ''' </summary>
    Private Const SideDefault As Integer = 0
    Private Const InsertionPointDefault As Integer = 0
    Private Const WallHeightDefault As Integer = 0
    Private Const FootingTypeDefault As Integer = 0
    Private Const IncludeLLipDefault As Integer = 0
    ''' <summary>
    ''' With 0.0, barrier point 0 and every footing sits on the subassembly's origin.
    ''' </summary>
    Private Const InsertionOffsetDefault As Double = 0.0
#End Region

#Region "Command names"

#End Region

    ''' <summary>
    ''' Barrier and footing codes serve twice: as the defaults shown for the string parameters, and
    ''' as a code DrawImplement always appends after the user's value. An untouched parameter
    ''' therefore reaches FormatCodes as that code repeated twice with a comma between.
    ''' </summary>
    Private PointCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Private LinkCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Private BarrierShapeCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    ''' <summary>
    ''' Footing points, links and shapes get Footing codes, so they stay apart from the barrier's
    ''' Barrier codes.
    ''' </summary>
    Private FootingPointCodeDefault As String = CodesSpecific.Codes.Footing.Code
    Private FootingLinkCodeDefault As String = CodesSpecific.Codes.Footing.Code
    Private FootingShapeCodeDefault As String = CodesSpecific.Codes.Footing.Code
#Region "Subassembly workings - do not change"


    ''' <summary>
    ''' This is where you set the input parameters for the sub-assembly.  For example, if you want the end user to be able to specify
    ''' the width of a lane, you will need to make sure you have an appropriate type of variable set as well here.  Any of the
    ''' variables that are set in the GetInputParameters will automatically show up as an input parameter on the dialog.
    ''' In the GetInputParametersImplement, follow the pattern below for your parameters.
    ''' </summary>
    ''' <param name="corridorState">Values set by the end user in the GUI or via the ModifyCorridor route</param>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        ' The base registrations run first, then this class adds its own parameters to the same
        ' collections.
        MyBase.GetInputParametersImplement(corridorState)
        Dim dblParams As ParamDoubleCollection = corridorState.ParamsDouble
        Dim longParams As ParamLongCollection = corridorState.ParamsLong
        Dim strParams As ParamStringCollection = corridorState.ParamsString

        ' These keys must match the strings DrawImplement passes to Value exactly. If they don't,
        ' the lookup there throws and the hard-coded fallback is used silently. All five are
        ' option selectors, not measurements.
        longParams.Add("Side", SideDefault)
        longParams.Add("InsertionPoint", InsertionPointDefault)
        longParams.Add("WallHeight", WallHeightDefault)
        longParams.Add("FootingType", FootingTypeDefault)
        longParams.Add("LLip", IncludeLLipDefault)
        dblParams.Add("InsertionOffset", InsertionOffsetDefault)
        ' Each code string may hold a comma-separated list, because DrawImplement splits it on ","
        ' when it passes the string to FormatCodes.
        strParams.Add("PointCode", PointCodeDefault)
        strParams.Add("LinkCode", LinkCodeDefault)
        strParams.Add("BarrierShapeCode", BarrierShapeCodeDefault)
        strParams.Add("FootingPointCode", FootingPointCodeDefault)
        strParams.Add("FootingLinkCode", FootingLinkCodeDefault)
        strParams.Add("FootingShapeCode", FootingShapeCodeDefault)
    End Sub


    ''' <summary>
    ''' This is where you draw the subassembly.  The Points collection and Links collection are two very important objects.
    ''' When you add points to the Points collection, you will receive a Point object as a return.  It is critical 
    ''' that you save a reference to these points, as they are used to create links and shapes.
    ''' Add links to the Links collection in the same manner.
    ''' The PointCodes, LinkCodes, and CodeToFeatureLineCode, CodeToCorridorSurfaceCode, and 
    ''' CodeToCorridorSurfaceContourLineCode collections are explained later in the documentation.
    ''' </summary>
    ''' <param name="corridorState"></param>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        ' Each Add on these collections returns the new object. The code keeps those objects in
        ' arrays, because later links take points and shapes take link arrays.
        Dim longParams As ParamLongCollection = corridorState.ParamsLong
        Dim dblParams As ParamDoubleCollection = corridorState.ParamsDouble
        Dim strParams As ParamStringCollection = corridorState.ParamsString
        Dim curPoints As PointCollection = corridorState.Points
        Dim curLinks As LinkCollection = corridorState.Links
        Dim curShapes As ShapeCollection = corridorState.Shapes

        '------------------------------------
        ' This part standard to get ready to draw
        '-----------------------------------
        ' Get the side and determine multiplier to case offset. Once done we can just build right and always include the multiplier (when building the other items)
        Dim Side As Long
        ' Each parameter read follows the same pattern: a bare Catch swallows any lookup failure
        ' and falls back to the same value as the registered default.
        Try
            Side = longParams.Value("Side")
        Catch
            Side = 0
        End Try
        ' dirMult multiplies every horizontal step below, so one set of formulas draws both sides.
        ' Side = 1 gives -1. Any other value, including out-of-range ones, gives +1.
        Dim dirMult As Integer = 1
        If Side = 1 Then
            dirMult = -1
        End If

        ' InsertionPoint decides which base corner of the barrier is point 0. Value 1 selects the
        ' mirrored layout; every other value selects the first layout. In Case 1, BackW and FrontW
        ' are instead chosen by a test for 0.
        Dim InsertionPoint As Long
        Try
            InsertionPoint = longParams.Value("InsertionPoint")
        Catch
            InsertionPoint = 0
        End Try

        Dim WallHeight As Long
        Try
            WallHeight = longParams.Value("WallHeight")
        Catch
            WallHeight = 0
        End Try

        Dim WHeight As Double
        ' Only WallHeight = 1 selects the 14.0 wall. Every other value, the default 0 included,
        ' gives 8.0. Case 3 later tests WHeight itself to pick its depth.
        If WallHeight = 1 Then
            WHeight = 14.0
        Else
            WHeight = 8.0
        End If


        '------------------------------------
        ' Get Parameters
        '-----------------------------------
        Dim FootingType As Long
        ' Only 1, 2 and 3 have a Case in the Select below. The default 0, and any other value,
        ' draws the barrier alone.
        Try
            FootingType = longParams.Value("FootingType")
        Catch ex As Exception
            FootingType = 0
        End Try
        ' LLip is read on every call but matters only in Case 2, where any nonzero value selects
        ' the six-point outline.
        Dim LLip As Long
        Try
            LLip = longParams.Value("LLip")
        Catch ex As Exception
            LLip = 0
        End Try

        Dim InsertionOffset As Double
        Try
            InsertionOffset = dblParams.Value("InsertionOffset")
        Catch
            InsertionOffset = 0.0
        End Try

        Dim PointCode As String
        Dim LinkCode As String
        Dim BarrierShapeCode As String
        Dim FootingPointCode As String
        Dim FootingLinkCode As String
        Dim FootingShapeCode As String

        ' The user's code and the default are joined with a comma. For example, a user value "A"
        ' gives "A," followed by the Barrier code, so the default code is never lost. If the
        ' lookup throws, the default alone is used.
        Try
            PointCode = strParams.Value("PointCode") & "," & PointCodeDefault
        Catch ex As Exception
            PointCode = PointCodeDefault
        End Try
        Try
            LinkCode = strParams.Value("LinkCode") & "," & LinkCodeDefault
        Catch ex As Exception
            LinkCode = LinkCodeDefault
        End Try
        Try
            BarrierShapeCode = strParams.Value("BarrierShapeCode") & "," & BarrierShapeCodeDefault
        Catch ex As Exception
            BarrierShapeCode = BarrierShapeCodeDefault
        End Try
        Try
            FootingPointCode = strParams.Value("FootingPointCode") & "," & FootingPointCodeDefault
        Catch ex As Exception
            FootingPointCode = FootingPointCodeDefault
        End Try
        Try
            FootingLinkCode = strParams.Value("FootingLinkCode") & "," & FootingLinkCodeDefault
        Catch ex As Exception
            FootingLinkCode = FootingLinkCodeDefault
        End Try
        Try
            FootingShapeCode = strParams.Value("FootingShapeCode") & "," & FootingShapeCodeDefault
        Catch ex As Exception
            FootingShapeCode = FootingShapeCodeDefault
        End Try


        '------------------------------------
        ' Special Calculation Variables
        '-----------------------------------
        Dim CalcWidth As Double = 16.75 / 12.0


        '------------------------------------
        ' Draw Barrier
        '------------------------------------
        Dim BarrierPts(12) As Point
        ' VB arrays declared with upper bound 12 hold 13 elements, indices 0 to 12. The 13 links
        ' form one closed loop, point 12 back to point 0, which Shapes.Add takes as the barrier
        ' outline. CalcWidth = 16.75/12 ≈ 1.3958 is the base width.
        Dim BarrierLinks(12) As Link

        ' Trace with dirMult 1, offset 0 and WHeight 8, as (offset, elevation). P0 (0,0), P1
        ' (0,0.25), P2 (0.4167,0.8333), P3 (0.6042,2.6667), P4 (0.6042,8), P5 (1.4375,8), P6
        ' (1.4375,7), P7 (1.3125,6.875), P8 (1.3125,2.6667), P9 (1.5,2.6667), P10 (1.5,1.6667),
        ' P11 (1.3958,1.5625), P12 (1.3958,0).
        If InsertionPoint <> 1 Then
            BarrierPts(0) = curPoints.Add(InsertionOffset * dirMult, 0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(1) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation + 0.25, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(2) = curPoints.Add(BarrierPts(1).Offset + 5.0 / 12.0 * dirMult, BarrierPts(1).Elevation + 7.0 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(3) = curPoints.Add(BarrierPts(2).Offset + 2.25 / 12.0 * dirMult, BarrierPts(2).Elevation + 22.0 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            ' P4 takes its elevation from P0 plus WHeight, not from P3. The wall top is therefore
            ' exactly 8.0 or 14.0 above the base, whatever the lower steps add up to.
            BarrierPts(4) = curPoints.Add(BarrierPts(3).Offset, BarrierPts(0).Elevation + WHeight, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(5) = curPoints.Add(BarrierPts(4).Offset + 10.0 / 12.0 * dirMult, BarrierPts(4).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(6) = curPoints.Add(BarrierPts(5).Offset, BarrierPts(5).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(7) = curPoints.Add(BarrierPts(6).Offset - 1.5 / 12.0 * dirMult, BarrierPts(6).Elevation - 1.5 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(8) = curPoints.Add(BarrierPts(7).Offset, BarrierPts(3).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(9) = curPoints.Add(BarrierPts(8).Offset + 2.25 / 12.0 * dirMult, BarrierPts(8).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(10) = curPoints.Add(BarrierPts(9).Offset, BarrierPts(9).Elevation - 1.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(11) = curPoints.Add(BarrierPts(10).Offset - 1.25 / 12.0 * dirMult, BarrierPts(10).Elevation - 1.25 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            ' The horizontal steps sum to (5+2.25+10-1.5+2.25-1.25)/12 = 16.75/12. P12 therefore
            ' lands exactly CalcWidth from P0, which the footings rely on when they place their
            ' matching corner at CalcWidth.
            BarrierPts(12) = curPoints.Add(BarrierPts(11).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierLinks(0) = curLinks.Add(BarrierPts(0), BarrierPts(1), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(1) = curLinks.Add(BarrierPts(1), BarrierPts(2), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(2) = curLinks.Add(BarrierPts(2), BarrierPts(3), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(3) = curLinks.Add(BarrierPts(3), BarrierPts(4), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(4) = curLinks.Add(BarrierPts(4), BarrierPts(5), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(5) = curLinks.Add(BarrierPts(5), BarrierPts(6), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(6) = curLinks.Add(BarrierPts(6), BarrierPts(7), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(7) = curLinks.Add(BarrierPts(7), BarrierPts(8), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(8) = curLinks.Add(BarrierPts(8), BarrierPts(9), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(9) = curLinks.Add(BarrierPts(9), BarrierPts(10), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(10) = curLinks.Add(BarrierPts(10), BarrierPts(11), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(11) = curLinks.Add(BarrierPts(11), BarrierPts(12), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            ' This link closes the outline back to P0 along the base.
            BarrierLinks(12) = curLinks.Add(BarrierPts(12), BarrierPts(0), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            Dim BarrierShape As Shape = curShapes.Add(BarrierLinks, FDOTSAUtilities.FormatCodes(BarrierShapeCode, ","))

        Else
            ' This branch draws the same profile reflected across the base width: a first-layout
            ' offset x becomes CalcWidth - x. P0 is now the other base corner. With the same
            ' inputs, P6 lands at -0.0417 and P12 at (0,1.5625).
            BarrierPts(0) = curPoints.Add(InsertionOffset * dirMult, 0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(1) = curPoints.Add(BarrierPts(0).Offset + CalcWidth * dirMult, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(2) = curPoints.Add(BarrierPts(1).Offset, BarrierPts(1).Elevation + 0.25, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(3) = curPoints.Add(BarrierPts(2).Offset - 5.0 / 12.0 * dirMult, BarrierPts(2).Elevation + 7.0 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            ' 2.0 + 8/12 = 32/12 ≈ 2.6667, the same elevation the first branch reaches at P3 by
            ' summing 0.25 + 7/12 + 22/12.
            BarrierPts(4) = curPoints.Add(BarrierPts(3).Offset - 2.25 / 12.0 * dirMult, BarrierPts(0).Elevation + 2.0 + 8.0 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(5) = curPoints.Add(BarrierPts(4).Offset, BarrierPts(0).Elevation + WHeight, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(6) = curPoints.Add(BarrierPts(5).Offset - 10.0 / 12.0 * dirMult, BarrierPts(5).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(7) = curPoints.Add(BarrierPts(6).Offset, BarrierPts(6).Elevation - 1, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(8) = curPoints.Add(BarrierPts(7).Offset + 1.5 / 12.0 * dirMult, BarrierPts(7).Elevation - 1.5 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(9) = curPoints.Add(BarrierPts(8).Offset, BarrierPts(4).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(10) = curPoints.Add(BarrierPts(9).Offset - 2.25 / 12.0 * dirMult, BarrierPts(9).Elevation, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierPts(11) = curPoints.Add(BarrierPts(10).Offset, BarrierPts(10).Elevation - 1, FDOTSAUtilities.FormatCodes(PointCode, ","))
            ' P12 reuses P0's offset, so the last link, P12 to P0, is vertical. P11 to P12 forms
            ' the 1.25/12 chamfer.
            BarrierPts(12) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(11).Elevation - 1.25 / 12.0, FDOTSAUtilities.FormatCodes(PointCode, ","))
            BarrierLinks(0) = curLinks.Add(BarrierPts(0), BarrierPts(1), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(1) = curLinks.Add(BarrierPts(1), BarrierPts(2), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(2) = curLinks.Add(BarrierPts(2), BarrierPts(3), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(3) = curLinks.Add(BarrierPts(3), BarrierPts(4), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(4) = curLinks.Add(BarrierPts(4), BarrierPts(5), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(5) = curLinks.Add(BarrierPts(5), BarrierPts(6), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(6) = curLinks.Add(BarrierPts(6), BarrierPts(7), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(7) = curLinks.Add(BarrierPts(7), BarrierPts(8), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(8) = curLinks.Add(BarrierPts(8), BarrierPts(9), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(9) = curLinks.Add(BarrierPts(9), BarrierPts(10), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(10) = curLinks.Add(BarrierPts(10), BarrierPts(11), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(11) = curLinks.Add(BarrierPts(11), BarrierPts(12), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            BarrierLinks(12) = curLinks.Add(BarrierPts(12), BarrierPts(0), FDOTSAUtilities.FormatCodes(LinkCode, ","))
            Dim MBarrierShape As Shape = curShapes.Add(BarrierLinks, FDOTSAUtilities.FormatCodes(BarrierShapeCode, ","))

        End If

        '------------------------------------
        ' Draw Footings
        '------------------------------------
        Select Case FootingType
            ' Trace for InsertionPoint 0 with dirMult 1: F0 (0,0), F1 (0,-1), F2 (-2.6,-1), F3
            ' (-2.6,-2), F4 (4.4,-2), F5 (4.4,-1), F6 (1.4,-1), F7 (1.3958,0). With the widths
            ' swapped, F2 is at -3.0, F4 at 4.0 and F6 again at 1.4.
            Case 1

                Dim FPts(7) As Point
                Dim FLinks(7) As Link

                Dim BackW As Double
                Dim FrontW As Double
                Dim FWidth As Double = 7.0
                Dim FootingHt As Double = 1.0
                Dim StemHt As Double = 1.0

                FPts(0) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                ' This test is against 0, not 1. An InsertionPoint of 2 or more draws the first
                ' barrier layout but gets the 3.0/2.6 footing split.
                If InsertionPoint = 0 Then
                    BackW = 2.6
                    FrontW = 3.0
                Else
                    BackW = 3.0
                    FrontW = 2.6
                End If
                FPts(1) = curPoints.Add(FPts(0).Offset, FPts(0).Elevation - StemHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                FPts(2) = curPoints.Add(FPts(1).Offset - BackW * dirMult, FPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                FPts(3) = curPoints.Add(FPts(2).Offset, FPts(2).Elevation - FootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                FPts(4) = curPoints.Add(FPts(3).Offset + FWidth * dirMult, FPts(3).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                FPts(5) = curPoints.Add(FPts(4).Offset, FPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                FPts(6) = curPoints.Add(FPts(5).Offset - FrontW * dirMult, FPts(5).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                ' F7 sits at CalcWidth from F0, on the barrier's other base corner, so the
                ' footing's top edge spans the barrier base.
                FPts(7) = curPoints.Add(FPts(0).Offset + CalcWidth * dirMult, FPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))

                FLinks(0) = curLinks.Add(FPts(0), FPts(1), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                FLinks(1) = curLinks.Add(FPts(1), FPts(2), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                FLinks(2) = curLinks.Add(FPts(2), FPts(3), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                ' Only the bottom link gets the extra Datum code, written here as a literal. Cases
                ' 2 and 3 take it from CodesSpecific instead.
                FLinks(3) = curLinks.Add(FPts(3), FPts(4), FDOTSAUtilities.FormatCodes(FootingLinkCode & ",Datum", ","))
                FLinks(4) = curLinks.Add(FPts(4), FPts(5), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                FLinks(5) = curLinks.Add(FPts(5), FPts(6), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                FLinks(6) = curLinks.Add(FPts(6), FPts(7), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                FLinks(7) = curLinks.Add(FPts(7), FPts(0), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                Dim FShape As Shape = curShapes.Add(FLinks, FDOTSAUtilities.FormatCodes(FootingShapeCode, ","))

            ' Case 2 draws a deeper footing. With LLip set, the outline has six points. Otherwise
            ' it has eight points and a 0.25 step.
            Case 2
                ' Any nonzero LLip selects this outline.
                If LLip <> 0 Then
                    Dim llipFPts(5) As Point
                    Dim llipFLinks(5) As Link
                    Dim PtW As Double = 5.6
                    Dim FootingHt As Double = 3.0
                    Dim LLipLen As Double = 7.0
                    Dim LLipHt As Double = 1.0

                    ' Trace with dirMult 1: L0 (0,0), L1 (0,-4), L2 (7,-4), L3 (7,-3), L4
                    ' (1.4,-3), L5 (1.3958,0). The 1.0 lip sits under the whole 7.0 bottom.
                    If InsertionPoint <> 1 Then
                        llipFPts(0) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(1) = curPoints.Add(llipFPts(0).Offset, llipFPts(0).Elevation - FootingHt - LLipHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(2) = curPoints.Add(llipFPts(1).Offset + LLipLen * dirMult, llipFPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(3) = curPoints.Add(llipFPts(2).Offset, llipFPts(2).Elevation + LLipHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(4) = curPoints.Add(llipFPts(3).Offset - PtW * dirMult, llipFPts(3).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(5) = curPoints.Add(llipFPts(0).Offset + CalcWidth * dirMult, llipFPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                    Else
                        ' Trace with dirMult 1: L0 (0,0), L1 (0,-3), L2 (-5.6,-3), L3 (-5.6,-4),
                        ' L4 (1.3958,-4), L5 (1.3958,0). The lip hangs under the back part, and
                        ' the bottom runs to CalcWidth.
                        llipFPts(0) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(1) = curPoints.Add(llipFPts(0).Offset, llipFPts(0).Elevation - FootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(2) = curPoints.Add(llipFPts(1).Offset - PtW * dirMult, llipFPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(3) = curPoints.Add(llipFPts(2).Offset, llipFPts(2).Elevation - LLipHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(4) = curPoints.Add(llipFPts(0).Offset + CalcWidth * dirMult, llipFPts(3).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        llipFPts(5) = curPoints.Add(llipFPts(4).Offset, llipFPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                    End If

                    llipFLinks(0) = curLinks.Add(llipFPts(0), llipFPts(1), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    llipFLinks(1) = curLinks.Add(llipFPts(1), llipFPts(2), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    llipFLinks(2) = curLinks.Add(llipFPts(2), llipFPts(3), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    llipFLinks(3) = curLinks.Add(llipFPts(3), llipFPts(4), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    llipFLinks(4) = curLinks.Add(llipFPts(4), llipFPts(5), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    llipFLinks(5) = curLinks.Add(llipFPts(5), llipFPts(0), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    ' The Datum code is added after the links are created, and it goes on
                    ' whichever link is the bottom edge: L1 to L2 in the first layout, L3 to L4 in
                    ' the other.
                    If InsertionPoint <> 1 Then
                        llipFLinks(1).Codes.Add(CodesSpecific.Codes.Datum.Code)
                    Else
                        llipFLinks(3).Codes.Add(CodesSpecific.Codes.Datum.Code)
                    End If
                    Dim llipFShape As Shape = curShapes.Add(llipFLinks, FDOTSAUtilities.FormatCodes(FootingShapeCode, ","))

                Else
                    ' Trace for InsertionPoint not 1, dirMult 1: F0 (0,0), F1 (0,-3), F2
                    ' (-0.25,-3), F3 (-0.25,-4), F4 (7.0,-4), F5 (7.0,-3), F6 (1.4,-3), F7
                    ' (1.3958,0).
                    Dim FPts(7) As Point
                    Dim FLinks(7) As Link

                    Dim FWidth As Double = 5.6
                    Dim AltFWidth As Double = 7.0
                    Dim FootingHt As Double = 1.0
                    Dim AltFootingHt As Double = 3.0
                    Dim TapW As Double = 0.25

                    If InsertionPoint <> 1 Then
                        FPts(0) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(1) = curPoints.Add(FPts(0).Offset, FPts(0).Elevation - AltFootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(2) = curPoints.Add(FPts(1).Offset - TapW * dirMult, FPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(3) = curPoints.Add(FPts(2).Offset, FPts(2).Elevation - FootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(4) = curPoints.Add(FPts(3).Offset + (AltFWidth + TapW) * dirMult, FPts(3).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(5) = curPoints.Add(FPts(4).Offset, FPts(4).Elevation + FootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(6) = curPoints.Add(FPts(5).Offset - FWidth * dirMult, FPts(5).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(7) = curPoints.Add(FPts(0).Offset + CalcWidth * dirMult, FPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                    Else
                        ' Trace with dirMult 1: F0 (0,0), F1 (0,-3), F2 (-5.6,-3), F3 (-5.6,-4),
                        ' F4 (1.65,-4), F5 (1.65,-3), F6 (1.4,-3), F7 (1.3958,0). The 7.25 bottom
                        ' now runs from -5.6 to 1.65.
                        FPts(0) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(1) = curPoints.Add(FPts(0).Offset, FPts(0).Elevation - AltFootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(2) = curPoints.Add(FPts(1).Offset - FWidth * dirMult, FPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(3) = curPoints.Add(FPts(2).Offset, FPts(2).Elevation - FootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(4) = curPoints.Add(FPts(3).Offset + (AltFWidth + TapW) * dirMult, FPts(3).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(5) = curPoints.Add(FPts(4).Offset, FPts(4).Elevation + FootingHt, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(6) = curPoints.Add(FPts(5).Offset - TapW * dirMult, FPts(5).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                        FPts(7) = curPoints.Add(FPts(0).Offset + CalcWidth * dirMult, FPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                    End If

                    FLinks(0) = curLinks.Add(FPts(0), FPts(1), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    FLinks(1) = curLinks.Add(FPts(1), FPts(2), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    FLinks(2) = curLinks.Add(FPts(2), FPts(3), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    ' In both layouts, link 3 from F3 to F4 is the bottom edge, so the same link
                    ' index carries Datum.
                    FLinks(3) = curLinks.Add(FPts(3), FPts(4), FDOTSAUtilities.FormatCodes(FootingLinkCode & "," & CodesSpecific.Codes.Datum.Code, ","))
                    FLinks(4) = curLinks.Add(FPts(4), FPts(5), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    FLinks(5) = curLinks.Add(FPts(5), FPts(6), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    FLinks(6) = curLinks.Add(FPts(6), FPts(7), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    FLinks(7) = curLinks.Add(FPts(7), FPts(0), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                    Dim MFShape As Shape = curShapes.Add(FLinks, FDOTSAUtilities.FormatCodes(FootingShapeCode, ","))

                End If

            ' Case 3 draws a plain rectangle under the barrier base, CalcWidth wide. Its depth is
            ' 6.5, or 8.5 when the 14.0 wall was chosen.
            Case 3
                Dim NFPts(3) As Point
                Dim NFLinks(3) As Link
                Dim TopEH As Double = 6.5
                ' An exact comparison is used here. WHeight is only ever assigned the literals
                ' 14.0 or 8.0, so it matches exactly when WallHeight = 1.
                If WHeight = 14.0 Then
                    TopEH = 8.5
                End If

                NFPts(0) = curPoints.Add(BarrierPts(0).Offset, BarrierPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                ' With an 8.0 wall and dirMult 1, the corners are (0,0), (0,-6.5), (1.3958,-6.5)
                ' and (1.3958,0).
                NFPts(1) = curPoints.Add(NFPts(0).Offset, NFPts(0).Elevation - TopEH, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                NFPts(2) = curPoints.Add(NFPts(1).Offset + CalcWidth * dirMult, NFPts(1).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))
                NFPts(3) = curPoints.Add(NFPts(2).Offset, NFPts(0).Elevation, FDOTSAUtilities.FormatCodes(FootingPointCode, ","))

                NFLinks(0) = curLinks.Add(NFPts(0), NFPts(1), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                ' The bottom edge is the only link of this rectangle that carries Datum.
                NFLinks(1) = curLinks.Add(NFPts(1), NFPts(2), FDOTSAUtilities.FormatCodes(FootingLinkCode & "," & CodesSpecific.Codes.Datum.Code, ","))
                NFLinks(2) = curLinks.Add(NFPts(2), NFPts(3), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                NFLinks(3) = curLinks.Add(NFPts(3), NFPts(0), FDOTSAUtilities.FormatCodes(FootingLinkCode, ","))
                Dim NFShape As Shape = curShapes.Add(NFLinks, FDOTSAUtilities.FormatCodes(FootingShapeCode, ","))


        End Select


    End Sub


#End Region 'Do not change *********************************************

End Class
