' Builds a road lane cross-section as a stack of closed shapes below a sloped finish grade: a
' first pavement layer, an optional second pavement layer, optional triangular safety-edge wedges
' at the inside and outside edges, a base layer and an optional subbase. The three Get...Implement
' overrides register the targets, inputs and outputs under string keys that DrawImplement reads
' back. DrawImplement reads every value with a fallback and, outside layout mode, replaces the
' slope and width from superelevation and targets. It then draws each layer from the corners of
' the one above and writes the values it used back as outputs. ConnectPoints is a separate helper
' that links an array of points into a closed loop.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.Runtime
Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific
Imports FDOTSUtils = PELTELINSubAssemblyUtilities.FDOTSAUtilities
Imports Autodesk

Public Class PELTELINLane
    Inherits PELTELINSubAssemblyUtilities.SATemplate

#Region "User Input Parameters - Constants"

    '------------------------------------------------------------------------------------------------------------------------------
    ' Mandatory Defaults
    '------------------------------------------------------------------------------------------------------------------------------

    Private Const SideDefault As Integer = 0
    ''' <summary>
    ''' The flags are read back as Long in DrawImplement, where any nonzero value counts as true and
    ''' the two values are summed to decide how many safety-edge wedges to draw.
    ''' </summary>
    Private Const hasSafetyEdgeInsideDefault As Integer = 0
    Private Const hasSafetyEdgeOutsideDefault As Integer = 0
    ''' <summary>
    ''' A nonzero type makes DrawImplement ask FDOTSUtils.GetSuperElevation for the slope outside
    ''' layout mode, so with this nonzero default the lookup runs unless the user sets 0.
    ''' </summary>
    Private Const SuperElevationTypeDefault As Integer = 12

    ''' <summary>
    ''' Slope is rise over run measured away from the origin on the chosen side: -0.02 over the
    ''' default width of 12 puts the outside edge 0.24 below the origin.
    ''' </summary>
    Private Const SlopeDefault As Double = -0.02
    Private Const WidthLaneDefault As Double = 12.0
    Private Const DepthPavement1Default As Double = 0.125
    Private Const DepthPavement2Default As Double = 0.5
    ''' <summary>
    ''' DepthBase must stay above zero, because DrawImplement stops with an error otherwise.
    ''' DepthPavement2 and DepthSubBase may be 0, which skips the second pavement layer and the
    ''' subbase respectively.
    ''' </summary>
    Private Const DepthBaseDefault As Double = 0.667
    Private Const DepthSubBaseDefault As Double = 1#
    ''' <summary>
    ''' These widths push the base's top corners past the pavement's bottom corners along the lane
    ''' slope; 0 places them at the pavement's bottom corners.
    ''' </summary>
    Private Const WidthExtensionBaseInsideDefault As Double = 0.0
    Private Const WidthExtensionBaseOutsideDefault As Double = 0.0


    '------------------------------------------------------------------------------------------------------------------------------
    ' Code Defaults
    '------------------------------------------------------------------------------------------------------------------------------
    Private CodePointInsideEdgeDefault As String = Codes.ETW.Code
    ''' <summary>
    ''' DrawImplement appends these defaults after whatever code string the user supplies. Unlike
    ''' the constants above, they are instance fields that take their values from Codes when the
    ''' object is created.
    ''' </summary>
    Private CodePointOutsideEdgeDefault As String = Codes.Lane.Code
    ''' <summary>
    ''' No input parameter exists for this code, so DrawImplement stamps it directly on both top
    ''' corners of the base.
    ''' </summary>
    Private CodePointEdgeOfBaseDefault As String = Codes.ETWBase.Code
    Private CodePointEdgeOfPavementDefault As String = Codes.EPS.Code

    Private CodeLinkFinishGradeDefault As String = Codes.Top.Code
    ''' <summary>
    ''' The slope label code has no input parameter and is added to the finish-grade link only when
    ''' the lane is wider than 6.
    ''' </summary>
    Private CodeLinkSlopeLabelDefault As String = Codes.SlopeLabel.Code
    Private CodeLinkBottomDefault As String = Codes.Datum.Code

    Private CodeShapePavement1Default As String = Codes.Pave1.Code
    Private CodeShapePavement2Default As String = Codes.Pave2.Code
    Private CodeShapeSafetyEdgeDefault As String = Codes.Pave3.Code
    Private CodeShapeBaseDefault As String = Codes.Base.Code
    Private CodeShapeSubBaseDefault As String = Codes.SubBase.Code

    Private functionExitCode As Integer

#End Region

#Region "Logical Names and Parameters"

    ' Required override that defines the logical names for the subassembly.
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As CorridorState)

        ' The base call runs first so the template's own logical names stay registered alongside
        ' these.
        MyBase.GetLogicalNamesImplement(corridorState)

        ' DrawImplement reads these keys back from ParamsOffsetTarget and ParamsElevationTarget.
        ' Those reads sit in Try blocks that swallow failures, so if a key here and its read there
        ' differ, the target is silently ignored.
        With corridorState.ParamsLong
            With .Add("TargetWidth", ParamTypeEnum.kWidthTarget)
                .DisplayName = "Lane Width"
            End With
            With .Add("TargetProfile", ParamTypeEnum.kProfileTarget)
                .DisplayName = "Target Profile"
            End With
        End With

    End Sub

    ' Required override that defines the basic input parameters for the subassembly.
    Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsLong


            'These are mandatory inputs.  If not passed, default is whatever is here.

            .Add("Side", SideDefault)
            ' Side 1 mirrors the lane to the left. Any other value, including the default 0, draws
            ' to the right.
            .Add("hasSafetyEdgeInside", hasSafetyEdgeInsideDefault)
            .Add("hasSafetyEdgeOutside", hasSafetyEdgeOutsideDefault)
            .Add("SuperElevationType", SuperElevationTypeDefault)

        End With

        With corridorState.ParamsDouble
            ' Each key must match the string DrawImplement reads. A missing key does not raise an
            ' error there; the read falls back to a default instead.
            .Add("Slope", SlopeDefault)
            .Add("WidthLane", WidthLaneDefault)
            .Add("DepthPavement1", DepthPavement1Default)
            .Add("DepthPavement2", DepthPavement2Default)
            .Add("DepthBase", DepthBaseDefault)
            .Add("DepthSubBase", DepthSubBaseDefault)
            .Add("WidthExtensionBaseInside", WidthExtensionBaseInsideDefault)
            .Add("WidthExtensionBaseOutside", WidthExtensionBaseOutsideDefault)
        End With

        With corridorState.ParamsString
            ' A value may hold several comma-separated codes. DrawImplement joins each value with
            ' its matching default before passing it to FDOTSUtils.FormatCodes.
            .Add("CodePointInsideEdge", CodePointInsideEdgeDefault)
            .Add("CodePointOutsideEdge", CodePointOutsideEdgeDefault)
            .Add("CodePointEdgeOfPavement", CodePointEdgeOfPavementDefault)
            .Add("CodeFinishGrade", CodeLinkFinishGradeDefault)
            .Add("CodePavement1", CodeShapePavement1Default)
            .Add("CodePavement2", CodeShapePavement2Default)
            .Add("CodeSafetyEdge", CodeShapeSafetyEdgeDefault)
            .Add("CodeBase", CodeShapeBaseDefault)
            .Add("CodeSubBase", CodeShapeSubBaseDefault)
            .Add("CodeBottom", CodeLinkBottomDefault)

        End With

    End Sub

    ' Defines output parameters applied to the corridor assemblies when it runs successfully
    ' The following parameters are used in this subassembly and are also passed on to the next subassembly:
    ' slope, pavement depths, base depth and subbase depth.

    Protected Overrides Sub GetOutputParametersImplement(corridorState As CorridorState)

        MyBase.GetOutputParametersImplement(corridorState)

        With corridorState.ParamsDouble
            ' These defaults only describe the outputs. DrawImplement overwrites them at its end
            ' with the values it drew with, so a slope changed by superelevation or the target
            ' profile is the one passed on.
            With .Add("Slope", SlopeDefault)
                .DisplayName = "Lane Slope"
                .Access = ParamAccessType.Output
            End With

            With .Add("DepthPavement1", DepthPavement1Default)
                .DisplayName = "Depth of Pavement 1"
                .Access = ParamAccessType.Output
            End With
            With .Add("DepthPavement2", DepthPavement2Default)
                .DisplayName = "Depth of Pavement 2"
                .Access = ParamAccessType.Output
            End With
            With .Add("DepthBase", DepthBaseDefault)
                .DisplayName = "Depth of Base"
                .Access = ParamAccessType.Output
            End With
            With .Add("DepthSubBase", DepthSubBaseDefault)
                .DisplayName = "Depth of SubBase"
                .Access = ParamAccessType.Output
            End With

        End With



    End Sub

#End Region

#Region "Main Routine"

#Region "Draw"
    ''' <summary>
    ''' Order matters throughout. First come parameter reads and the validity checks, then target
    ''' overrides, then the pavement layers top-down. The safety edges and base follow, since they
    ''' hang off the bottom corners of the lowest pavement layer, and the outputs come last.
    ''' pointsArray and linksArray are reused for each layer, so their contents depend on which
    ''' layers have already been drawn.
    ''' </summary>
    Protected Overrides Sub DrawImplement(corridorState As CorridorState)
        '-------------------------------------------------------------------------------------------------------------------------------
        ' Declare Variables
        '-------------------------------------------------------------------------------------------------------------------------------
        Dim targetData As Autodesk.Civil.Runtime.ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        Dim targetElevData As Autodesk.Civil.Runtime.ParamElevationTargetCollection = corridorState.ParamsElevationTarget

        Dim pointsCol As PointCollection = corridorState.Points
        Dim linkCol As LinkCollection = corridorState.Links
        Dim shapesCol As ShapeCollection = corridorState.Shapes

        Dim paramsOut As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim paramsDbl As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsStr As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        '-------------------------------------------------------------------------------------------------------------------------------
        ' Store the Parameter values in local variables -- handy for the offsets, string codes, etc.
        '-------------------------------------------------------------------------------------------------------------------------------

        Dim intSide As Integer
        Try
            ' Every read is wrapped so that a missing or unreadable parameter falls back to a
            ' value instead of aborting the draw.
            intSide = paramsOut.Value("Side")
        Catch ex As Exception
            intSide = SideDefault
        End Try


        Dim lnghasSafetyEdgeInside As Long
        Try
            lnghasSafetyEdgeInside = paramsOut.Value("hasSafetyEdgeInside")
        Catch ex As Exception
            lnghasSafetyEdgeInside = hasSafetyEdgeInsideDefault
        End Try


        Dim lnghasSafetyEdgeOutside As Long
        Try
            lnghasSafetyEdgeOutside = paramsOut.Value("hasSafetyEdgeOutside")
        Catch ex As Exception
            lnghasSafetyEdgeOutside = hasSafetyEdgeOutsideDefault
        End Try

        Dim intSuperElevationType As Integer
        Try
            intSuperElevationType = paramsOut.Value("SuperElevationType")
        Catch ex As Exception
            intSuperElevationType = SuperElevationTypeDefault
        End Try


        Dim sideMultiplier As Double
        ' Only offsets are mirrored. Elevations use width times slope unchanged, so a negative
        ' slope falls away from the origin on either side.
        If intSide = 1 Then ' Left
            sideMultiplier = -1.0
        Else
            sideMultiplier = 1.0 ' Right and Center
        End If


        Dim slopeDbl As Double
        Try
            slopeDbl = paramsDbl.Value("Slope")
        Catch ex As Exception
            slopeDbl = SlopeDefault
        End Try


        Dim widthLaneDbl As Double
        Try
            widthLaneDbl = paramsDbl.Value("WidthLane")
        Catch ex As Exception
            widthLaneDbl = WidthLaneDefault
        End Try

        Dim depthDblPave1 As Double
        Try
            depthDblPave1 = paramsDbl.Value("DepthPavement1")
        Catch ex As Exception
            depthDblPave1 = DepthPavement1Default
        End Try


        Dim depthDblPave2 As Double
        Try
            depthDblPave2 = paramsDbl.Value("DepthPavement2")
        Catch ex As Exception
            depthDblPave2 = DepthPavement2Default
        End Try


        Dim depthBase As Double
        Try
            depthBase = paramsDbl.Value("DepthBase")
        Catch ex As Exception
            ' DepthBase and DepthSubBase fall back to 0 rather than to their default constants. A
            ' failed DepthBase read therefore ends the draw at the base check below, and a failed
            ' DepthSubBase read omits the subbase.
            depthBase = 0.0
        End Try

        Dim depthSubBase As Double
        Try
            depthSubBase = paramsDbl.Value("DepthSubBase")
        Catch ex As Exception
            depthSubBase = 0.0
        End Try


        Dim widthExtBaseInside As Double
        Try
            widthExtBaseInside = paramsDbl.Value("WidthExtensionBaseInside")
        Catch ex As Exception
            widthExtBaseInside = WidthExtensionBaseInsideDefault
        End Try

        Dim widthExtBaseOutside As Double
        Try
            widthExtBaseOutside = paramsDbl.Value("WidthExtensionBaseOutside")
        Catch ex As Exception
            widthExtBaseOutside = WidthExtensionBaseOutsideDefault
        End Try

        '   Grab string codes to apply to links, points and shapes

        Dim codeListPointInsideEdge As String
        Try
            ' The user codes and the default are joined with a comma, so a user value of A,B
            ' becomes A,B followed by the default code. If the read fails, only the default is
            ' used.
            codeListPointInsideEdge = String.Concat(paramsStr.Value("CodePointInsideEdge"), ",", CodePointInsideEdgeDefault)
        Catch ex As Exception
            codeListPointInsideEdge = CodePointInsideEdgeDefault
        End Try


        Dim codeListPointOutsideEdge As String
        Try
            codeListPointOutsideEdge = String.Concat(paramsStr.Value("CodePointOutsideEdge"), ",", CodePointOutsideEdgeDefault)
        Catch ex As Exception
            codeListPointOutsideEdge = CodePointOutsideEdgeDefault
        End Try


        Dim codeListPointEdgeOfPavement As String
        Try
            codeListPointEdgeOfPavement = String.Concat(paramsStr.Value("CodePointEdgeOfPavement"), ",", CodePointEdgeOfPavementDefault)
        Catch ex As Exception
            codeListPointEdgeOfPavement = CodePointEdgeOfPavementDefault
        End Try

        Dim codeLinkFinishGrade As String
        Try
            codeLinkFinishGrade = String.Concat(paramsStr.Value("CodeFinishGrade"), ",", CodeLinkFinishGradeDefault)
        Catch ex As Exception
            codeLinkFinishGrade = CodeLinkFinishGradeDefault
        End Try


        Dim codeShapePavement1 As String
        Try
            codeShapePavement1 = String.Concat(paramsStr.Value("CodePavement1"), ",", CodeShapePavement1Default)
        Catch ex As Exception
            codeShapePavement1 = CodeShapePavement1Default
        End Try


        Dim codeShapePavement2 As String
        Try
            codeShapePavement2 = String.Concat(paramsStr.Value("CodePavement2"), ",", CodeShapePavement2Default)
        Catch ex As Exception
            codeShapePavement2 = CodeShapePavement2Default
        End Try


        Dim codeShapeSafetyEdge As String
        Try
            codeShapeSafetyEdge = String.Concat(paramsStr.Value("CodeSafetyEdge"), ",", CodeShapeSafetyEdgeDefault)
        Catch ex As Exception
            codeShapeSafetyEdge = CodeShapeSafetyEdgeDefault
        End Try

        Dim codeShapeBase As String
        Try
            codeShapeBase = String.Concat(paramsStr.Value("CodeBase"), ",", CodeShapeBaseDefault)
        Catch ex As Exception
            ' The base and subbase fallbacks name the Codes entries directly. These match the
            ' field defaults as long as those fields keep their initial values.
            codeShapeBase = Codes.Base.Code
        End Try


        Dim codeShapeSubBase As String
        Try
            codeShapeSubBase = String.Concat(paramsStr.Value("CodeSubBase"), ",", CodeShapeSubBaseDefault)
        Catch ex As Exception
            codeShapeSubBase = Codes.SubBase.Code
        End Try


        Dim codeLinkBottom As String
        Try
            codeLinkBottom = String.Concat(paramsStr.Value("CodeBottom"), ",", CodeLinkBottomDefault)
        Catch ex As Exception
            codeLinkBottom = CodeLinkBottomDefault
        End Try


        '-------------------------------------------------------------------------------------------------------------------------------
        ' Check various error conditions -- depth <= 0, width < 0
        '-------------------------------------------------------------------------------------------------------------------------------

        If depthDblPave1 <= 0.0 Then
            ' Only the first pavement depth must be positive. A second pavement depth of 0 or less
            ' just skips that layer.
            FDOTSUtils.RecordError(corridorState, CorridorError.ShapeError, "Pavement depth must be greater then zero!", corridorState.CurrentSubassemblyName)
            Exit Sub
        End If

        If depthBase <= 0.0 Then
            ' The base is always drawn once drawing starts, so a zero or negative depth would make
            ' a degenerate shape. The draw stops here with nothing added.
            FDOTSUtils.RecordError(corridorState, CorridorError.ShapeError, "Base depth must be greater then zero!", corridorState.CurrentSubassemblyName)
            Exit Sub
        End If

        If widthLaneDbl < 0.0 Then
            ' A negative width is only a warning, unlike the depth checks, which record errors. In
            ' both cases nothing is drawn and no outputs are written.
            FDOTSUtils.RecordWarning(corridorState, CorridorError.TransitionWarning, "Lane width is less than zero.  Subassembly draws nothing and continues to next.", corridorState.CurrentSubassemblyName)
            Exit Sub
        End If

        '---------------------------------------------------------------------------------------------------------------------------------
        ' Draw
        '---------------------------------------------------------------------------------------------------------------------------------

        Dim linksArray(3) As Autodesk.Civil.DatabaseServices.Link
        ' pointsArray holds the four corners of the layer being drawn and is later grown to hold
        ' safety-edge points.
        Dim pointsArray(3) As Autodesk.Civil.DatabaseServices.Point
        ' pointsArray(0) and (1) are overwritten when the second pavement layer is drawn. This
        ' array keeps the lane's two top points so the safety-edge wedges can close back onto the
        ' finish grade.
        Dim pointsBaselineArray(1) As Autodesk.Civil.DatabaseServices.Point ' Keeps track of baseline points for future use.  

        ' All geometry is placed relative to the subassembly origin at offset 0, elevation 0.
        Dim offsetBaseLine As Double = 0.0
        Dim elevationBaseLine As Double = 0.0

        Dim offsetEndPoint As Double = 0.0
        Dim elevationEndPoint As Double = 0.0

        Dim shpPavement1 As Shape

        Dim curDoc As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
        Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = curDoc.TransactionManager
        ' Get the baseline point
        If corridorState.Mode <> CorridorMode.Layout Then
            Dim oIdAlign As Autodesk.AutoCAD.DatabaseServices.ObjectId
            Dim pGeom As PointInMem = New PointInMem
            ' GetAlignmentAndOrigin fills the alignment id and pGeom. The station, offset and
            ' elevation in pGeom locate the origin for the superelevation and target calculations
            ' below.
            FDOTSUtils.GetAlignmentAndOrigin(corridorState, oIdAlign, pGeom)
            Dim alignmentObj As Autodesk.Civil.DatabaseServices.Alignment =
                tm.GetObject(oIdAlign, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False, True)
            If intSuperElevationType <> 0 Then
                Try
                    ' A failed lookup is swallowed and leaves the parameter slope in place.
                    slopeDbl = FDOTSUtils.GetSuperElevation(corridorState, alignmentObj, intSide, intSuperElevationType)
                Catch ex As Exception

                End Try
            End If

            Dim widthOffsetTgt As WidthOffsetTarget = Nothing
            Dim offsetTarget As Double
            Dim elevationTarget As Double
            Dim alignmentDirection As Double
            Try
                widthOffsetTgt = targetData.Value("TargetWidth")
                If widthOffsetTgt IsNot Nothing Then
                    ' When the width target resolves, the lane spans from the origin to the
                    ' target. For example, a target at offset 30 with the origin at offset 18
                    ' gives a width of 12. If it does not resolve, the parameter width stays.
                    If FDOTSUtils.CalcAlignmentOffsetToThisAlignment(oIdAlign, pGeom.Station, widthOffsetTgt, intSide, offsetTarget, elevationTarget, alignmentDirection) Then
                        widthLaneDbl = Math.Abs(offsetTarget - pGeom.Offset)
                    Else
                        ' do nothing.  
                    End If
                End If
            Catch ex As Exception

            End Try
            Dim lengthSlope As Double
            Dim profileTargetData As Autodesk.Civil.DatabaseServices.SlopeElevationTarget = Nothing
            Try
                profileTargetData = targetElevData.Value("TargetProfile")
                If profileTargetData IsNot Nothing Then
                    Try
                        ' The profile target is applied after the width target, so the slope is
                        ' measured over the final width. A target 0.24 above the origin over a
                        ' width of 12 gives 0.02. When it resolves, this replaces any
                        ' superelevation slope.
                        lengthSlope = profileTargetData.GetElevation(oIdAlign,
                                                                          pGeom.Station, intSide) - pGeom.Elevation
                        slopeDbl = lengthSlope / widthLaneDbl


                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try
        End If


        ' At run time, widths of 0.1 or less draw nothing and write no outputs. In layout mode
        ' they are raised to 0.1 below, so a preview still appears.
        If widthLaneDbl <= 0.1 And corridorState.Mode <> CorridorMode.Layout Then
            Exit Sub
        End If

        If widthLaneDbl <= 0.1 And corridorState.Mode = CorridorMode.Layout Then
            widthLaneDbl = 0.1
        End If

        '-------------------------------------------------------------------------------------------------------------------------------
        ' Draw Pavement Layers
        '-------------------------------------------------------------------------------------------------------------------------------
        Dim pave1Exist As Boolean = False
        Dim pave2Exist As Boolean = False
        ' pave1Exist follows DepthPavement2 and gates the second pavement layer; pave2Exist
        ' follows DepthSubBase and gates the subbase.
        If depthDblPave2 > 0 Then pave1Exist = True
        If depthSubBase > 0 Then pave2Exist = True

        'CREATE POINTS
        pointsArray(0) = pointsCol.Add(offsetBaseLine, elevationBaseLine, FDOTSUtils.FormatCodes(codeListPointInsideEdge, ","))
        pointsBaselineArray(0) = pointsArray(0)

        ' The corner order is 0 top inside, 1 top outside, 2 bottom outside, 3 bottom inside. For
        ' a left lane of width 12 at slope -0.02, corner 1 lands at offset -12, elevation -0.24.
        offsetEndPoint = widthLaneDbl * sideMultiplier
        elevationEndPoint = widthLaneDbl * slopeDbl
        pointsArray(1) = pointsCol.Add(offsetEndPoint, elevationEndPoint, FDOTSUtils.FormatCodes(codeListPointOutsideEdge, ","))

        pointsBaselineArray(1) = pointsArray(1)

        ' The bottom corners sit straight below the top ones, so each layer has vertical sides and
        ' a bottom parallel to the finish grade.
        pointsArray(2) = pointsCol.Add(pointsArray(1).Offset, pointsArray(1).Elevation - depthDblPave1, String.Empty)
        pointsArray(3) = pointsCol.Add(0.0, pointsArray(0).Elevation - depthDblPave1, String.Empty)

        'Create Links of the Shape
        linksArray(0) = linkCol.Add(pointsArray(0), pointsArray(1), FDOTSUtils.FormatCodes(codeLinkFinishGrade, ","))
        If widthLaneDbl > 6 Then
            linksArray(0).Codes.Add(CodeLinkSlopeLabelDefault)
        End If

        linksArray(1) = linkCol.Add(pointsArray(1), pointsArray(2), String.Empty)
        ' Links run 0-1-2-3-0, so the four close into the shape. The pavement code on the bottom
        ' link marks the layer's underside.
        linksArray(2) = linkCol.Add(pointsArray(2), pointsArray(3), FDOTSUtils.FormatCodes(codeShapePavement1, ","))

        linksArray(3) = linkCol.Add(pointsArray(3), pointsArray(0), String.Empty)          'Create Links of the Shape
        shpPavement1 = shapesCol.Add(linksArray, FDOTSUtils.FormatCodes(codeShapePavement1, ",")) 'Create the Shape

        If pave1Exist Then
            ' The bottom corners of the layer above become this layer's top corners, so the layers
            ' meet without a gap. After this block, pointsArray(2) and (3) are the bottom corners
            ' of the lowest pavement layer; without it they are still the first layer's bottom
            ' corners.
            pointsArray(0) = pointsArray(3)
            pointsArray(1) = pointsArray(2)
            pointsArray(2) = pointsCol.Add(pointsArray(1).Offset, pointsArray(1).Elevation - depthDblPave2, String.Empty)
            pointsArray(3) = pointsCol.Add(pointsArray(0).Offset, pointsArray(0).Elevation - depthDblPave2, String.Empty)
            'Create Links of the Shape
            linksArray(0) = linkCol.Add(pointsArray(0), pointsArray(1), String.Empty)
            linksArray(1) = linkCol.Add(pointsArray(1), pointsArray(2), String.Empty)
            linksArray(2) = linkCol.Add(pointsArray(2), pointsArray(3), FDOTSUtils.FormatCodes(codeShapePavement2, ","))
            linksArray(3) = linkCol.Add(pointsArray(3), pointsArray(0), String.Empty)          'Create Links of the Shape
            shpPavement1 = shapesCol.Add(linksArray, FDOTSUtils.FormatCodes(codeShapePavement2, ",")) 'Create the Shape
        End If

        Dim loopPointAccessLocation As Integer
        Dim safetyEdgeTotalDepth As Double = 0
        Dim linksSafety1() As Link = Nothing
        Dim linksSafety2() As Link = Nothing
        Dim linksSafety3() As Link = Nothing
        ' The summed flags choose the case: a total of 1 draws one wedge, 2 draws both, and any
        ' other total, including 0, draws none.
        Select Case lnghasSafetyEdgeInside + lnghasSafetyEdgeOutside

            Case 1


                loopPointAccessLocation = 1

                ' ReDim Preserve keeps the four pavement corners while adding a slot for the wedge
                ' point.
                ReDim Preserve pointsArray(4)

                linksSafety1 = New Link(2) {}
                ' The wedge's horizontal run is the full pavement depth over tan 30°. With the
                ' defaults, 0.625 / 0.577 gives about 1.083, so the finish-grade face rises at 30
                ' degrees from the wedge bottom.
                safetyEdgeTotalDepth = (depthDblPave1 + depthDblPave2) / Math.Tan(FDOTSUtils.DegreesToRadians(30))
            Case 2
                loopPointAccessLocation = 2

                ReDim Preserve pointsArray(5)

                linksSafety2 = New Link(2) {}
                linksSafety3 = New Link(2) {}
                safetyEdgeTotalDepth = (depthDblPave1 + depthDblPave2) / Math.Tan(FDOTSUtils.DegreesToRadians(30))


            Case Else
                loopPointAccessLocation = 0
        End Select

        ' Exactly one flag counts here, so at most one of the two blocks below runs and either one
        ' may use pointsArray(4).
        If loopPointAccessLocation = 1 Then
            If lnghasSafetyEdgeInside Then
                ' The inside point lies one run beyond the bottom inside corner, on the side away
                ' from the lane, and continues the lane slope. This keeps the wedge bottom
                ' parallel to the grade and a full pavement depth below the extended surface.
                pointsArray(4) = pointsCol.Add(pointsArray(3).Offset - (sideMultiplier * (safetyEdgeTotalDepth)), pointsArray(3).Elevation - (safetyEdgeTotalDepth * slopeDbl), FDOTSUtils.FormatCodes(codeListPointEdgeOfPavement, ","))

                ' The wedge closes on pointsBaselineArray(0), the top inside point, because
                ' pointsArray(0) may now hold the second layer's top corner.
                linksSafety1(0) = linkCol.Add(pointsBaselineArray(0), pointsArray(3), String.Empty)
                linksSafety1(1) = linkCol.Add(pointsArray(3), pointsArray(4), FDOTSUtils.FormatCodes(codeLinkBottom, ","))
                linksSafety1(2) = linkCol.Add(pointsArray(4), pointsBaselineArray(0), FDOTSUtils.FormatCodes(codeLinkFinishGrade, ","))
                'CREATE SHAPE
                shpPavement1 = shapesCol.Add(linksSafety1, FDOTSUtils.FormatCodes(codeShapeSafetyEdge, ","))
            End If



            'right sided
            If lnghasSafetyEdgeOutside Then
                ' The outside point mirrors the inside one: one run past the bottom outside
                ' corner, continuing the slope, closed onto the top outside point.
                pointsArray(4) = pointsCol.Add(pointsArray(2).Offset + (safetyEdgeTotalDepth) * sideMultiplier, pointsArray(2).Elevation + (safetyEdgeTotalDepth * slopeDbl), FDOTSUtils.FormatCodes(codeListPointEdgeOfPavement, ","))

                linksSafety1(0) = linkCol.Add(pointsBaselineArray(1), pointsArray(2), String.Empty)
                linksSafety1(1) = linkCol.Add(pointsArray(2), pointsArray(4), FDOTSUtils.FormatCodes(codeLinkBottom, ","))
                linksSafety1(2) = linkCol.Add(pointsArray(4), pointsBaselineArray(1), FDOTSUtils.FormatCodes(codeLinkFinishGrade, ","))
                'CREATE SHAPE
                shpPavement1 = shapesCol.Add(linksSafety1, FDOTSUtils.FormatCodes(codeShapeSafetyEdge, ","))
            End If
        End If

        If loopPointAccessLocation = 2 Then
            ' With both flags set, the two wedges use separate points (4 and 5) and separate link
            ' arrays, and otherwise match the single-wedge geometry.
            pointsArray(4) = pointsCol.Add(pointsArray(3).Offset - (sideMultiplier * (safetyEdgeTotalDepth)), pointsArray(3).Elevation - (safetyEdgeTotalDepth * slopeDbl), FDOTSUtils.FormatCodes(codeListPointEdgeOfPavement, ","))

            linksSafety2(0) = linkCol.Add(pointsBaselineArray(0), pointsArray(3), String.Empty)
            linksSafety2(1) = linkCol.Add(pointsArray(3), pointsArray(4), FDOTSUtils.FormatCodes(codeLinkBottom, ","))
            linksSafety2(2) = linkCol.Add(pointsArray(4), pointsBaselineArray(0), FDOTSUtils.FormatCodes(codeLinkFinishGrade, ","))
            'CREATE SHAPE
            shpPavement1 = shapesCol.Add(linksSafety2, FDOTSUtils.FormatCodes(codeShapeSafetyEdge, ","))

            'right sided
            pointsArray(5) = pointsCol.Add(pointsArray(2).Offset + (safetyEdgeTotalDepth * sideMultiplier), pointsArray(2).Elevation + (safetyEdgeTotalDepth * slopeDbl), FDOTSUtils.FormatCodes(codeListPointEdgeOfPavement, ","))
            linksSafety3(0) = linkCol.Add(pointsBaselineArray(1), pointsArray(2), String.Empty)
            linksSafety3(1) = linkCol.Add(pointsArray(2), pointsArray(5), FDOTSUtils.FormatCodes(codeLinkBottom, ","))
            linksSafety3(2) = linkCol.Add(pointsArray(5), pointsBaselineArray(1), FDOTSUtils.FormatCodes(codeLinkFinishGrade, ","))
            'CREATE SHAPE
            shpPavement1 = shapesCol.Add(linksSafety3, FDOTSUtils.FormatCodes(codeShapeSafetyEdge, ","))
        End If


        Dim pointsBase(3) As Point
        Dim linksBase(3) As Link

        'CREATE BASE POINTS
        pointsBase(0) = pointsCol.Add(pointsArray(3).Offset - (sideMultiplier * widthExtBaseInside), pointsArray(3).Elevation - (widthExtBaseInside * slopeDbl), CodePointEdgeOfBaseDefault)
        ' The base's top corners sit the extension widths past the pavement's bottom corners along
        ' the lane slope. For example, an outside extension of 1 on a right lane of width 12 puts
        ' pointsBase(1) at offset 13, 0.02 lower than the pavement's bottom outside corner at
        ' slope -0.02.
        pointsBase(1) = pointsCol.Add(pointsArray(2).Offset + (sideMultiplier * widthExtBaseOutside), pointsArray(2).Elevation + (widthExtBaseOutside * slopeDbl), CodePointEdgeOfBaseDefault)
        ' The base gets vertical sides of depthBase, like the pavement layers.
        pointsBase(2) = pointsCol.Add(pointsBase(1).Offset, pointsBase(1).Elevation - depthBase, String.Empty)
        pointsBase(3) = pointsCol.Add(pointsBase(0).Offset, pointsBase(0).Elevation - depthBase, String.Empty)
        'CREATE LINKS
        linksBase(0) = linkCol.Add(pointsBase(0), pointsBase(1), String.Empty)
        linksBase(1) = linkCol.Add(pointsBase(1), pointsBase(2), String.Empty)
        If pave2Exist = False Then  ' If there is no subbase, close base link with Bottom Code
            linksBase(2) = linkCol.Add(pointsBase(2), pointsBase(3), FDOTSUtils.FormatCodes(codeLinkBottom, ","))
        Else    ' If there is a subbase, make the final link base so the Base Areas will be calculated correctly
            linksBase(2) = linkCol.Add(pointsBase(2), pointsBase(3), FDOTSUtils.FormatCodes(codeShapeBase, ","))
        End If


        linksBase(3) = linkCol.Add(pointsBase(3), pointsBase(0), String.Empty)          'Create Links of the Shape
        Dim shpBase As Shape = shapesCol.Add(linksBase, FDOTSUtils.FormatCodes(codeShapeBase, ",")) 'Create the Shape

        If pave2Exist Then
            ' The subbase hangs below the base in the same way the second pavement layer hangs
            ' below the first, reusing the base's bottom corners as its top.
            pointsBase(0) = pointsBase(3)
            pointsBase(1) = pointsBase(2)
            pointsBase(2) = pointsCol.Add(pointsBase(1).Offset, pointsBase(1).Elevation - depthSubBase, String.Empty)
            pointsBase(3) = pointsCol.Add(pointsBase(0).Offset, pointsBase(0).Elevation - depthSubBase, String.Empty)
            'CREATE LINKS
            linksBase(0) = linkCol.Add(pointsBase(0), pointsBase(1), String.Empty)
            linksBase(1) = linkCol.Add(pointsBase(1), pointsBase(2), String.Empty)
            ' The subbase's bottom link carries both the Bottom codes and the subbase codes,
            ' joined with a comma before formatting, so the lowest surface keeps the Bottom code.
            linksBase(2) = linkCol.Add(pointsBase(2), pointsBase(3), FDOTSUtils.FormatCodes(codeLinkBottom & ", " & codeShapeSubBase, ","))
            linksBase(3) = linkCol.Add(pointsBase(3), pointsBase(0), String.Empty)          'Create Links of the Shape
            shpBase = shapesCol.Add(linksBase, FDOTSUtils.FormatCodes(codeShapeSubBase, ",")) 'Create the Shape
        End If

        'set default param outputs
        paramsDbl.Add("Slope", slopeDbl)
        ' These outputs are written only when drawing finishes, so every early exit above leaves
        ' them unwritten. The base extensions are written as well, although
        ' GetOutputParametersImplement does not declare them as outputs.
        paramsDbl.Add("DepthPavement1", depthDblPave1)
        paramsDbl.Add("DepthPavement2", depthDblPave2)
        paramsDbl.Add("DepthBase", depthBase)
        paramsDbl.Add("DepthSubBase", depthSubBase)
        paramsDbl.Add("WidthExtensionBaseInside", widthExtBaseInside)
        paramsDbl.Add("WidthExtensionBaseOutside", widthExtBaseOutside)

    End Sub
#End Region
#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Fills LnkAry with code-less links from each point to the next and from the last point back
    ''' to the first, forming a closed loop. It returns 0 on success, or records an error and
    ''' returns -1 when the two arrays differ in length.
    ''' </summary>
    Public Function ConnectPoints(PtAry() As Point, ByRef LnkAry() As Link, corridorState As corridorstate) As Integer
        If PtAry.Length <> LnkAry.Length Then
            FDOTSUtils.RecordError(corridorState, CorridorError.PointMarkerError, "Mismatched point and link arrays ", "PELTELINLaneWithCG")
            Return -1
        End If
        Dim lnkColl As LinkCollection = corridorState.Links
        ' For example, three points give links 0 to 1, 1 to 2 and 2 to 0, one per array slot.
        Dim tmpLnkArrayUpper As Integer = PtAry.Length
        For iLnk = 0 To tmpLnkArrayUpper - 1
            If iLnk = tmpLnkArrayUpper - 1 Then
                ' The last slot closes the loop back to the first point, so no link ever reads
                ' past the end of PtAry.
                LnkAry(iLnk) = lnkColl.Add(PtAry(iLnk), PtAry(0), String.Empty)
                Exit For
            End If
            LnkAry(iLnk) = lnkColl.Add(PtAry(iLnk), PtAry(iLnk + 1), String.Empty)
        Next
        Return 0
    End Function

#End Region

End Class
