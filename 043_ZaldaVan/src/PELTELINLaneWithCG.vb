' Draws a corridor subassembly: a sloped travel lane ending at a curb and gutter, with two
' pavement layers, a base slab and an optional subbase beneath. GetLogicalNamesImplement,
' GetInputParametersImplement and GetOutputParametersImplement register the targets and parameters
' that DrawImplement later reads back by name from the CorridorState. When a read throws,
' DrawImplement falls back to the class's default values. It then builds point arrays region by
' region, with later regions reusing points of earlier ones, closes each array into a loop of
' links with ConnectPoints, and adds each loop as a shape. The sign of the lane slope picks one of
' two curb geometries, and the pavement depths compared with the front curb height decide how each
' layer meets the curb.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific

''' <summary>
''' Inherits SATemplate, whose overridable steps the corridor engine calls; the three registration
''' overrides call MyBase first.
''' </summary>
Public Class PELTELINLaneWithCG
    Inherits SATemplate
    Private Const SideDefault As Integer = 0
    ''' <summary>
    ''' Only the value 1 is tested for this flag, so any other value behaves as 0.
    ''' </summary>
    Private Const hasAdjacentFlexiblePavementDefault As Integer = 0
    ''' <summary>
    ''' CurbTypeDefault 2 selects the valley row in DrawImplement's Select Case; types 0 to 2 become
    ''' 3 to 5 when the drop curb trigger resolves.
    ''' </summary>
    Private Const CurbTypeDefault As Integer = 2
    ''' <summary>
    ''' Any nonzero SuperElevationType, this default included, makes DrawImplement replace the lane
    ''' slope with FDOTSAUtilities.GetSuperElevation outside layout mode.
    ''' </summary>
    Private Const SuperElevationTypeDefault As Integer = 12
    ''' <summary>
    ''' Slope is rise over run; a negative value falls as the lane runs outward to the curb, and a
    ''' positive value selects the curb geometry for a lane rising toward it.
    ''' </summary>
    Private Const SlopeDefault As Double = -0.02
    Private Const WidthLaneDefault As Double = 12.0
    Private Const DepthPavement1Default As Double = 0.125
    Private Const DepthPavement2Default As Double = 0.5
    Private Const DepthBaseDefault As Double = 0.667
    Private Const DepthSubBaseDefault As Double = 1.0
    Private Const WidthExtensionBaseOutsideDefault As Double = 0.333
    ''' <summary>
    ''' 1/48 of the length unit is the drop from the lane edge to the curb lip when the lane falls
    ''' to the curb. It is also subtracted wherever pavement depth is compared with the front curb
    ''' height.
    ''' </summary>
    Private Const QuarterInch As Double = 1 / 48
    ''' <summary>
    ''' 0.125 of the length unit is how far the point under the curb front moves back toward the
    ''' lane when hasAdjacentFlexiblePavement is 1.
    ''' </summary>
    Private Const OneAndOneHalfInch As Double = 0.125
    ''' <summary>
    ''' The code defaults come from Codes. DrawImplement appends each one after the user's string so
    ''' that both are applied, and uses the default alone when reading the parameter throws.
    ''' </summary>
    Private CodePointInsideEdgeDefault As String = Codes.ETW.Code
    Private CodePointOutsideEdgeDefault As String = Codes.Lane.Code
    Private CodePointEdgeOfBaseDefault As String = Codes.ETWBase.Code
    Private CodeLinkFinishGradeDefault As String = Codes.Top.Code
    Private CodeLinkSlopeLabelDefault As String = Codes.SlopeLabel.Code
    Private CodeLinkBottomDefault As String = Codes.Datum.Code
    Private CodeShapePavement1Default As String = Codes.Pave1.Code
    Private CodeShapePavement2Default As String = Codes.Pave2.Code
    Private CodeShapeBaseDefault As String = Codes.Base.Code
    Private CodeShapeSubBaseDefault As String = Codes.SubBase.Code
    Private CodePointLipDefault As String = Codes.Flange.Code
    Private CodePointGutterDefault As String = Codes.Flowline_Gutter.Code
    Private CodePointFaceDefault As String = Codes.Face_Curb.Code
    Private CodePointBackDefault As String = Codes.BackCurb.Code
    ''' <summary>
    ''' Two codes are joined with a comma, so the curb's top links receive both.
    ''' </summary>
    Private CodeLinkTopDefault As String = Codes.Top.Code + ", " + Codes.TopCurb.Code
    Private CodeShapeCurbDefault As String = Codes.Curb.Code
    ''' <summary>
    ''' Holds the result of the most recent ConnectPoints call: 0 on success, -1 when the point and
    ''' link arrays differ in length.
    ''' </summary>
    Private functionExitCode As Integer

    ''' <summary>
    ''' Registers three target slots the user can bind in corridor properties, two offset targets
    ''' and one elevation target. DrawImplement reads them back under the same names.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        Dim paramslg As ParamLongCollection = corridorState.ParamsLong
        Dim p As ParamLong
        p = paramslg.Add("TargetWidth", ParamLogicalNameType.OffsetTarget)
        p.DisplayName = "Lane Width"
        ' If an offset can be computed for this target at the current station, curb types 0 to 2
        ' are turned into their dropped forms.
        p = paramslg.Add("DropCurbTrigger", ParamLogicalNameType.OffsetTarget)
        p.DisplayName = "Drop Curb Trigger Line"
        p = paramslg.Add("TargetProfile", ParamLogicalNameType.ElevationTarget)
        p.DisplayName = "Target Profile"
    End Sub
    ''' <summary>
    ''' Registers every input with its default. DrawImplement reads each one by the same key string,
    ''' so a key renamed here makes that read throw and quietly fall back to the default.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim paramslg As ParamLongCollection = corridorState.ParamsLong
        paramslg.Add("Side", SideDefault)
        paramslg.Add("hasAdjacentFlexiblePavement", hasAdjacentFlexiblePavementDefault)
        paramslg.Add("CurbType", CurbTypeDefault)
        paramslg.Add("SuperElevationType", SuperElevationTypeDefault)
        Dim paramsdbl As ParamDoubleCollection = corridorState.ParamsDouble
        paramsdbl.Add("Slope", SlopeDefault)
        paramsdbl.Add("WidthLane", WidthLaneDefault)
        paramsdbl.Add("DepthPavement1", DepthPavement1Default)
        paramsdbl.Add("DepthPavement2", DepthPavement2Default)
        paramsdbl.Add("DepthBase", DepthBaseDefault)
        paramsdbl.Add("DepthSubBase", DepthSubBaseDefault)
        paramsdbl.Add("WidthExtensionBaseOutside", WidthExtensionBaseOutsideDefault)
        Dim paramsstr As ParamStringCollection = corridorState.ParamsString
        paramsstr.Add("CodePointInsideEdge", CodePointInsideEdgeDefault)
        paramsstr.Add("CodePointOutsideEdge", CodePointOutsideEdgeDefault)
        paramsstr.Add("CodeFinishGrade", CodeLinkFinishGradeDefault)
        paramsstr.Add("CodePavement1", CodeShapePavement1Default)
        paramsstr.Add("CodePavement2", CodeShapePavement2Default)
        paramsstr.Add("CodeBase", CodeShapeBaseDefault)
        paramsstr.Add("CodeSubBase", CodeShapeSubBaseDefault)
        paramsstr.Add("CodeBottom", CodeLinkBottomDefault)

        paramsstr.Add("CodeLip", CodePointLipDefault)
        paramsstr.Add("CodeGutter", CodePointGutterDefault)
        paramsstr.Add("CodeFace", CodePointFaceDefault)
        paramsstr.Add("CodeBack", CodePointBackDefault)
        paramsstr.Add("CodeTop", CodeLinkTopDefault)
        paramsstr.Add("CodeCurb", CodeShapeCurbDefault)
    End Sub

    ''' <summary>
    ''' Registers five doubles again as display-only outputs under the same names as the inputs.
    ''' DrawImplement adds them once more after drawing, with the values it actually used.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
        'Public parameters are set here for use in Corridor Properties Parameters tab and use with Assembly Overrides on both a corridor and station range basis.
        Dim paramsdbl As ParamDoubleCollection = corridorState.ParamsDouble
        Dim param As IParam
        param = paramsdbl.Add("Slope", SlopeDefault) : param.DisplayName = "Lane Slope" : param.Access = ParamAccessType.DisplayOnly
        param = paramsdbl.Add("DepthPavement1", DepthPavement1Default) : param.DisplayName = "Depth of Pavement 1" : param.Access = ParamAccessType.DisplayOnly
        param = paramsdbl.Add("DepthPavement2", DepthPavement2Default) : param.DisplayName = "Depth of Pavement 2" : param.Access = ParamAccessType.DisplayOnly
        param = paramsdbl.Add("DepthBase", DepthBaseDefault) : param.DisplayName = "Depth of Base" : param.Access = ParamAccessType.DisplayOnly
        param = paramsdbl.Add("DepthSubBase", DepthSubBaseDefault) : param.DisplayName = "Depth of SubBase" : param.Access = ParamAccessType.DisplayOnly
    End Sub

    ''' <summary>
    ''' Reads the parameters and, outside layout mode, applies targets and superelevation. It then
    ''' draws five shapes in a fixed order: pavement 1, curb, pavement 2, base slab and subbase.
    ''' Later shapes copy offsets and elevations from points of earlier ones, so the regions cannot
    ''' be reordered.
    ''' </summary>
    Protected Overrides Sub DrawImplement(corridorState As CorridorState)
        Dim points As PointCollection = corridorState.Points
        Dim links As LinkCollection = corridorState.Links
        Dim shapes As ShapeCollection = corridorState.Shapes

        Dim ParamOffsetLaneTarget As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        Dim ParamElevationProfileTarget As ParamElevationTargetCollection = corridorState.ParamsElevationTarget
        ' This is the same ParamsOffsetTarget collection as ParamOffsetLaneTarget, read under a
        ' different key.
        Dim ParamDropCurbOffsetTarget As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        Dim paramslg As ParamLongCollection = corridorState.ParamsLong
        Dim paramdbl As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramstr As ParamStringCollection = corridorState.ParamsString

        Dim Side, hasAdjacentFlexiblePavement, CurbType, SuperElevationType As Integer
        Dim LaneSlope, LaneWidth, DepPave1, DepPave2, DepBase, DepSub, WidthTransition As Double
        Dim CodePointInside, CodePointOutside, CodeFinishGrade, CodePavement1, CodePavement2 As String
        Dim CodeBase, CodeSubBase, CodeBottom, CodeLip, CodeGutter, CodeFace, CodeBack As String
        Dim CodeTop, CodeCurb As String

        'get input parameters from the corridor state
        Try
            ' Each read is wrapped so that a missing or unreadable parameter takes the class
            ' default instead of stopping the draw.
            Side = paramslg.Value("Side")
        Catch ex As System.Exception
            Side = SideDefault
        End Try
        Try
            hasAdjacentFlexiblePavement = paramslg.Value("hasAdjacentFlexiblePavement")
        Catch ex As System.Exception
            hasAdjacentFlexiblePavement = hasAdjacentFlexiblePavementDefault
        End Try
        Try
            CurbType = paramslg.Value("CurbType")
        Catch ex As System.Exception
            CurbType = CurbTypeDefault
        End Try
        Try
            SuperElevationType = paramslg.Value("SuperElevationType")
        Catch ex As System.Exception
            SuperElevationType = SuperElevationTypeDefault
        End Try
        ' Mult mirrors every horizontal step. Runs are multiplied by -1 on the left side so they
        ' head away from the alignment, while elevations are left unchanged.
        Dim Mult As Double = 0.0
        If Side = AlignmentSide.Left Then
            Mult = -1.0
        Else
            Mult = 1.0
        End If
        Try
            LaneSlope = paramdbl.Value("Slope")
        Catch ex As System.Exception
            LaneSlope = SlopeDefault
        End Try
        Try
            LaneWidth = paramdbl.Value("WidthLane")
        Catch ex As System.Exception
            LaneWidth = WidthLaneDefault
        End Try
        Try
            DepPave1 = paramdbl.Value("DepthPavement1")
        Catch ex As System.Exception
            DepPave1 = DepthPavement1Default
        End Try
        Try
            DepPave2 = paramdbl.Value("DepthPavement2")
        Catch ex As System.Exception
            DepPave2 = DepthPavement2Default
        End Try
        Try
            DepBase = paramdbl.Value("DepthBase")
        Catch ex As Exception
            DepBase = DepthBaseDefault
        End Try
        Try
            DepSub = paramdbl.Value("DepthSubBase")
        Catch ex As Exception
            DepSub = DepthSubBaseDefault
        End Try
        Try
            WidthTransition = paramdbl.Value("WidthExtensionBaseOutside")
        Catch ex As System.Exception
            WidthTransition = WidthExtensionBaseOutsideDefault
        End Try
        Try
            ' The user code comes first, then a comma, then the default code. FormatCodes receives
            ' the comma as its separator, so the point gets the user's code along with the
            ' default.
            CodePointInside = paramstr.Value("CodePointInsideEdge") + "," + CodePointInsideEdgeDefault
        Catch ex As System.Exception
            CodePointInside = CodePointInsideEdgeDefault
        End Try
        Try
            CodePointOutside = paramstr.Value("CodePointOutsideEdge") + "," + CodePointOutsideEdgeDefault
        Catch ex As System.Exception
            CodePointOutside = CodePointOutsideEdgeDefault
        End Try
        Try
            CodeFinishGrade = paramstr.Value("CodeFinishGrade") + "," + CodeLinkFinishGradeDefault
        Catch ex As System.Exception
            CodeFinishGrade = CodeLinkFinishGradeDefault
        End Try
        Try
            CodePavement1 = paramstr.Value("CodePavement1") + "," + CodeShapePavement1Default
        Catch ex As System.Exception
            CodePavement1 = CodeShapePavement1Default
        End Try
        Try
            CodePavement2 = paramstr.Value("CodePavement2") + "," + CodeShapePavement2Default
        Catch ex As System.Exception
            CodePavement2 = CodeShapePavement2Default
        End Try
        Try
            CodeBase = paramstr.Value("CodeBase") + "," + CodeShapeBaseDefault
        Catch ex As System.Exception
            CodeBase = CodeShapeBaseDefault
        End Try
        Try
            CodeSubBase = paramstr.Value("CodeSubBase") + "," + CodeShapeSubBaseDefault
        Catch ex As System.Exception
            CodeSubBase = Codes.SubBase.Code
        End Try
        Try
            CodeBottom = paramstr.Value("CodeBottom") + "," + CodeLinkBottomDefault
        Catch ex As System.Exception
            CodeBottom = CodeLinkBottomDefault
        End Try
        Try
            CodeLip = paramstr.Value("CodeLip") + "," + CodePointLipDefault
        Catch ex As System.Exception
            CodeLip = CodePointLipDefault
        End Try
        Try
            CodeGutter = paramstr.Value("CodeGutter") + "," + CodePointGutterDefault
        Catch ex As System.Exception
            CodeGutter = CodePointGutterDefault
        End Try
        Try
            CodeFace = paramstr.Value("CodeFace") + "," + CodePointFaceDefault
        Catch ex As System.Exception
            CodeFace = CodePointFaceDefault
        End Try
        Try
            CodeBack = paramstr.Value("CodeBack") + "," + CodePointBackDefault
        Catch ex As System.Exception
            CodeBack = CodePointBackDefault
        End Try
        Try
            CodeTop = paramstr.Value("CodeTop") + "," + CodeLinkTopDefault
        Catch ex As System.Exception
            CodeTop = CodeLinkTopDefault
        End Try
        ' Unlike the other reads, a failure here ends the draw before anything is added.
        Try
            CodeCurb = paramstr.Value("CodeCurb") + "," + CodeShapeCurbDefault
        Catch ex As System.Exception
            CodeCurb = CodeShapeCurbDefault
            Exit Sub
        End Try

        'Error and warning check
        If DepPave1 <= 0 Then
            ' Pavement 1 and base depths must be positive; otherwise an error is recorded and
            ' nothing is drawn.
            FDOTSAUtilities.RecordError(corridorState, CorridorError.InvalidApplicabilityFailMsg, "Pavement depth must be greater then zero!",
                                        corridorState.CurrentSubassemblyName)
            Exit Sub
        End If
        If DepBase <= 0 Then
            FDOTSAUtilities.RecordError(corridorState, CorridorError.InvalidApplicabilityFailMsg, "Base depth must be greater then zero!",
                                        corridorState.CurrentSubassemblyName)
            Exit Sub
        End If
        ' This width check runs before any width target is applied, so a width produced later by
        ' TargetWidth is not tested here.
        If LaneWidth < 0.1 Then
            FDOTSAUtilities.RecordWarning(corridorState, CorridorError.InvalidApplicabilityPassMsg, "Lane width is near zero!  Subassembly draws nothing and continues to next.",
                                        corridorState.CurrentSubassemblyName)
            Exit Sub
        End If
        Dim BitBahind As Boolean = False 'set to true when the lane slopes up toward the curb
        ' Each array's size is the point count of one closed shape. ConnectPoints needs matching
        ' point and link lengths, so every ReDim below resizes both arrays.
        Dim PtArrayPave(0 To 4) As Point
        Dim LnkArrayPave(0 To 4) As Link
        Dim PtArrayPave2(0 To 3) As Point
        Dim LnkArrayPave2(0 To 3) As Link
        Dim PtArrayCurb(0 To 5) As Point
        Dim LnkArrayCurb(0 To 5) As Link
        Dim PtArrayBaseSlab(0 To 7) As Point
        Dim LnkArrayBaseSlab(0 To 7) As Link
        Dim PtArraySubBase(0 To 5) As Point
        Dim LnkArraySubBase(0 To 5) As Link

        'Get the db reference needed for most Civil 3D commands
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = db.TransactionManager

        Dim AlignmentIDRef As ObjectId
        Dim InputPoint As PointInMem

        ' Targets and superelevation need the alignment and the station, so in layout mode they
        ' are skipped and the lane is drawn from parameter values alone.
        If corridorState.Mode <> CorridorMode.Layout Then
            InputPoint = New PointInMem
            FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, AlignmentIDRef, InputPoint)
            ' The alignment is opened for read through the working database's transaction manager
            ' and passed to the superelevation lookup.
            Dim al As Alignment = tm.GetObject(AlignmentIDRef, OpenMode.ForRead, False)

            'Super Elevation
            If SuperElevationType Then
                ' If superelevation fails, the exception message is recorded and the draw ends;
                ' the slope parameter is not used as a fallback here.
                Try
                    LaneSlope = FDOTSAUtilities.GetSuperElevation(corridorState, al, Side, SuperElevationType)
                Catch ex As System.Exception
                    FDOTSAUtilities.RecordError(corridorState, CorridorError.ContextFailMsg, ex.Message,
                                                corridorState.CurrentSubassemblyName)
                    Exit Sub
                End Try
            End If
            Dim myLaneTarget As WidthOffsetTarget = Nothing, myCurbTrigger As WidthOffsetTarget = Nothing
            ' offVal, elevVal and stnVal take the outputs of both offset target calls, but only
            ' the width calculation reads offVal.
            Dim offVal As Double = Nothing, elevVal As Double = Nothing, stnVal As Double = Nothing
            Try
                ' Any failure while resolving or computing the width target keeps LaneWidth from
                ' the parameter.
                myLaneTarget = ParamOffsetLaneTarget.Value("TargetWidth")
                If myLaneTarget IsNot Nothing Then
                    If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(AlignmentIDRef, InputPoint.Station, myLaneTarget,
                            Side, offVal, elevVal, stnVal) Then
                        ' The width is the target's distance from the alignment minus this
                        ' subassembly's own offset toward that side. On the right, target 30 and
                        ' CurrentOffset 12 give 30 - 12 = 18. On the left, -30 and -12 give 30 -
                        ' (-12 × -1) = 18.
                        LaneWidth = Math.Abs(offVal) - corridorState.CurrentOffset * Mult
                    Else
                        'failed to calculate offset
                        'proceed with default lane width
                    End If
                End If
            Catch ex As System.Exception
            End Try

            Dim myProfileTarget As SlopeElevationTarget = Nothing
            Dim myDeltaZ As Double
            Try
                myProfileTarget = ParamElevationProfileTarget.Value("TargetProfile")
                If myProfileTarget IsNot Nothing Then
                    Try
                        myDeltaZ = myProfileTarget.GetElevation(AlignmentIDRef,
                        InputPoint.Station, Side) - InputPoint.Elevation
                        ' The slope becomes the rise from the origin to the target profile divided
                        ' by LaneWidth, after any width target. For example, profile 100.5 and
                        ' origin 100.0 over 12 give about 0.0417, which then selects the
                        ' up-sloping curb geometry.
                        LaneSlope = myDeltaZ / LaneWidth
                    Catch ex As System.Exception
                        'failed
                        'proceed with slope from subassembly UI
                    End Try
                End If
            Catch ex As System.Exception
            End Try

            Try
                myCurbTrigger = ParamDropCurbOffsetTarget.Value("DropCurbTrigger")
                If myCurbTrigger IsNot Nothing Then
                    If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(AlignmentIDRef, InputPoint.Station, myCurbTrigger,
                            Side, offVal, elevVal, stnVal) Then
                        ' Only whether the trigger's offset can be computed matters; its value is
                        ' not used. Types 0, 1 and 2 map to 3, 4 and 5, and type 6 is left as it
                        ' is.
                        If CurbType < 3 Then
                            CurbType = CurbType + 3  '3=dropped curb
                        End If
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End If

        Dim RunR, RiseR, elevdelta As Double
        Dim FndCurbDef As CurbDimensions
        Dim PtEtw As Point
        Dim ArrayLastIndex As Integer
        Dim MyCorridorShape As Autodesk.Civil.DatabaseServices.Shape
        Dim ptTryLine, ptTryLineEnd, ptTryLineBase, ptTryLineBaseEnd As Point2d
        Dim mySlopeLine, myBaseExtLine As Line2d
        Dim pts As Point2d()

        RunR = 0.0 : RiseR = 0.0
        ' Point 0 is the lane's inside edge at the subassembly origin (0, 0); every later point is
        ' placed relative to existing points in this offset and elevation frame.
        PtArrayPave(0) = points.Add(RunR, RiseR, FDOTSAUtilities.FormatCodes(CodePointInside, ","))

        ' Outside lane edge: the default width 12 at -0.02 gives (12, -0.24) on the right and
        ' (-12, -0.24) on the left.
        RunR = LaneWidth * Mult
        RiseR = LaneWidth * LaneSlope
        PtArrayPave(1) = points.Add(RunR, RiseR, FDOTSAUtilities.FormatCodes(CodePointOutside, ","))

        PtEtw = PtArrayPave(1)
        ' Lip, Gutter, Top, TopDep, Face, Back and Bottom set the curb outline drawn in region 5,
        ' while FntTyp and FntMin set its front height. A CurbType outside 0 to 6 leaves every
        ' dimension at zero.
        Select Case CurbType
            Case 0  'used for glutter and normal layaway curbs.
                FndCurbDef.Lip = 7.0 / 12
                FndCurbDef.FntTyp = 0.5
                FndCurbDef.FntMin = 0.5
                FndCurbDef.Bottom = 16.0 / 12
                FndCurbDef.Back = 11.0 / 12
                FndCurbDef.Top = 9.0 / 12
                FndCurbDef.TopDep = 3.0 / 12
                FndCurbDef.Face = 5.0 / 12
                FndCurbDef.Gutter = 9.0 / 12
            Case 1  'used for gutter and normal layaway curbs.
                FndCurbDef.Lip = 18.0 / 12
                FndCurbDef.FntTyp = 15.0 / 24
                FndCurbDef.FntMin = 0.5
                FndCurbDef.Bottom = 27.0 / 12
                FndCurbDef.Back = 11.0 / 12
                FndCurbDef.Top = 9.0 / 12
                FndCurbDef.TopDep = 3.0 / 12
                FndCurbDef.Face = 5.0 / 12
                FndCurbDef.Gutter = 9.0 / 12
            Case 2  'Valley Down without lip Lay Away only
                FndCurbDef.Lip = 1 + 1 / 3 'per PELTELIN 2010 Standards Index 300
                FndCurbDef.FntTyp = 15.0 / 24
                FndCurbDef.FntMin = 0.5
                FndCurbDef.Bottom = 24.0 / 12
                FndCurbDef.Back = 1
                FndCurbDef.Top = 0.5
                FndCurbDef.TopDep = 0
                FndCurbDef.Face = 6.0 / 12
                FndCurbDef.Gutter = 2.0 / 3
            ' The dropped types 3 to 5 have a shorter Back and Face than types 0 to 2, and Top and
            ' TopDep of zero, so the curb's face and back points land on the same spot.
            Case 3  'Type F and E dropped
                FndCurbDef.Lip = 7.0 / 12
                FndCurbDef.FntTyp = 0.5
                FndCurbDef.FntMin = 0.5
                FndCurbDef.Bottom = 16.0 / 12
                FndCurbDef.Back = 6.0 / 12
                FndCurbDef.Top = 0.0
                FndCurbDef.TopDep = 0.0
                FndCurbDef.Face = 0.5 / 12
                FndCurbDef.Gutter = 9.0 / 12
            Case 4  'Type F dropped
                FndCurbDef.Lip = 18.0 / 12
                FndCurbDef.FntTyp = 15.0 / 24
                FndCurbDef.FntMin = 0.5
                FndCurbDef.Bottom = 27.0 / 12
                FndCurbDef.Back = 15.0 / 24
                FndCurbDef.Top = 0.0
                FndCurbDef.TopDep = 0.0
                FndCurbDef.Face = 1.0 / 12
                FndCurbDef.Gutter = 9.0 / 12
            Case 5  'Valley Down dropped
                FndCurbDef.Lip = 1 + 1 / 3 'per PELTELIN 2010 Standards Index 300
                FndCurbDef.FntTyp = 15.0 / 24
                FndCurbDef.FntMin = 0.5
                FndCurbDef.Bottom = 24.0 / 12
                FndCurbDef.Back = 15.0 / 24
                FndCurbDef.Top = 0.0
                FndCurbDef.TopDep = 0.0
                FndCurbDef.Face = 1.0 / 12
                FndCurbDef.Gutter = 2.0 / 3
            ' Type 6 is never produced by the drop curb trigger, which only remaps types below 3.
            Case 6  'MCB setup, see elev param subassembly dimensions
                FndCurbDef.Lip = 2.0
                FndCurbDef.FntTyp = 7.0 / 12
                FndCurbDef.FntMin = 7.0 / 12
                FndCurbDef.Bottom = 3.5
                FndCurbDef.Back = 7.0 / 12
                FndCurbDef.Top = 1.0
                FndCurbDef.TopDep = 3.0 / 12
                FndCurbDef.Face = 3.0 / 12
                FndCurbDef.Gutter = 1.5
        End Select

        'Calculate information about the lane slope
        Dim FrontCurbHeight As Double

        ' A lane rising toward the curb derives its front height from the slope and the lip, held
        ' to at least FntMin. For example, type 0 at slope 0.02 gives |0.02 × 7/12 + 5/12 - 11/12|
        ' ≈ 0.488, which is raised to 0.5. A level or falling lane uses FntTyp instead.
        If LaneSlope > 0 Then 'lane slopes up toward the curb
            BitBahind = True
            FrontCurbHeight = GetFrontCurbHeightFromSlope(LaneSlope, FndCurbDef.Lip, FndCurbDef.Face, FndCurbDef.Back)
            If FrontCurbHeight < FndCurbDef.FntMin Then
                FrontCurbHeight = FndCurbDef.FntMin
            End If
        Else
            BitBahind = False
            FrontCurbHeight = FndCurbDef.FntTyp
        End If

        If BitBahind = True Then
            '"Front" elevation is hooked to the edge of travel way point
            PtEtw.Codes.Add(FDOTSAUtilities.FormatCodes(CodeLip, ","))
            ' The lane edge point itself becomes curb point 0 and gains the lip code. The lip is
            ' therefore shared, and pavement 1 keeps only four points.
            PtArrayCurb(0) = PtEtw
        Else
            '"Front" elevation is 1/4" below the edge of travel way point
            PtArrayCurb(0) = points.Add(PtEtw.Offset, PtEtw.Elevation - QuarterInch, FDOTSAUtilities.FormatCodes(CodeLip, ","))
            ' When the lane falls, a separate lip point 1/48 below the lane edge serves as both
            ' curb point 0 and pavement 1 point 2. For example, a lane edge at -0.24 puts the lip
            ' at about -0.2608.
            PtArrayPave(2) = PtArrayCurb(0)
        End If
        PtEtw.Dispose() 'garbage cleanup

        '3. Region pavement base slab
        'PtArrayCurb(5) is the point below the curb front at the front curb height.
        If hasAdjacentFlexiblePavement = 1 Then
            ' With adjacent flexible pavement this point moves back toward the lane, so the curb
            ' front line from PtArrayCurb(0) to PtArrayCurb(5) leans instead of standing vertical.
            ' Every intersection below is taken against that line.
            RunR = PtArrayCurb(0).Offset - OneAndOneHalfInch * Mult
        Else
            RunR = PtArrayCurb(0).Offset
        End If
        ' PtArrayCurb(5) sits FrontCurbHeight below the lip point; this is the curb bottom level
        ' that the pavement, curb and base regions all meet.
        RiseR = PtArrayCurb(0).Elevation - FrontCurbHeight
        PtArrayCurb(5) = points.Add(RunR, RiseR, String.Empty)
        ' From here PtEtw holds the curb bottom point, not the lane edge; pavement 1 and the
        ' curb's bottom back corner read its position.
        PtEtw = PtArrayCurb(5)

        'reset variabes for next calculations
        RunR = 0.0 : RiseR = 0.0

        '4. Region pavement 1
        If BitBahind = True Then
            'shrink the arrays to four members
            ReDim Preserve PtArrayPave(3)
            ' ReDim without Preserve is enough for the links because none exist yet, while the
            ' point array keeps its first entries.
            ReDim LnkArrayPave(3)

            If DepPave1 > FrontCurbHeight Then
            ElseIf DepPave1 = FrontCurbHeight Then  'draws vertical drop from existing pavement.
                ' Pavement 1's bottom ends exactly at the curb bottom point, so its outer side
                ' runs straight down the curb front.
                PtArrayPave(2) = PtEtw
                PtArrayPave(3) = points.Add(PtArrayPave(0).Offset, PtArrayPave(0).Elevation - DepPave1, String.Empty)
            ElseIf DepPave1 < FrontCurbHeight Then
                RunR = LaneWidth + 1 : RiseR = (LaneWidth + 1) * LaneSlope
                PtArrayPave(3) = points.Add(PtArrayPave(0).Offset, PtArrayPave(0).Elevation - DepPave1, String.Empty)
                If hasAdjacentFlexiblePavement = 1 Then
                    ' The bottom of pavement 1 runs from under the inside edge parallel to the
                    ' lane, and its crossing with the curb front line becomes the outer bottom
                    ' corner. The trial line spans LaneWidth + 1 so that it passes the curb.
                    ptTryLine = New Point2d(PtArrayPave(3).Offset, PtArrayPave(3).Elevation)
                    ptTryLineEnd = New Point2d(PtArrayPave(3).Offset + RunR * Mult, PtArrayPave(3).Elevation + RiseR)
                    mySlopeLine = New Line2d(ptTryLine, ptTryLineEnd)
                    ptTryLineBase = New Point2d(PtArrayCurb(0).Offset, PtArrayCurb(0).Elevation)
                    ptTryLineBaseEnd = New Point2d(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation)
                    myBaseExtLine = New Line2d(ptTryLineBase, ptTryLineBaseEnd)
                    pts = mySlopeLine.IntersectWith(myBaseExtLine)
                    PtArrayPave(2) = points.Add(pts(0).X, pts(0).Y, String.Empty)
                Else
                    ' Without flexible pavement, the outer bottom corner lies straight below the
                    ' lane edge point, DepPave1 down.
                    PtArrayPave(2) = points.Add(PtArrayPave(1).Offset, PtArrayPave(1).Elevation - DepPave1, String.Empty)
                End If
            End If
        Else
            ' The lip's quarter-inch drop is taken off pavement 1's depth, because the layer is
            ' measured below the lane edge while its outer side starts at the lip. With the
            ' defaults, 0.125 - 1/48 ≈ 0.104 is below type 2's front height of 0.625, so the last
            ' branch runs.
            If DepPave1 - QuarterInch > FrontCurbHeight Then
            ElseIf DepPave1 - QuarterInch = FrontCurbHeight Then
                PtArrayPave(3) = PtEtw
                ' The outer bottom corner is the curb bottom point itself.
                PtArrayPave(4) = points.Add(PtArrayPave(0).Offset, PtArrayPave(0).Elevation - DepPave1, String.Empty)
            ElseIf DepPave1 - QuarterInch < FrontCurbHeight Then
                PtArrayPave(4) = points.Add(PtArrayPave(0).Offset, PtArrayPave(0).Elevation - DepPave1, String.Empty)
                ' RiseR is the depth still remaining below the lip point; the branch without
                ' flexible pavement uses it.
                RunR = LaneWidth + 1 : RiseR = DepPave1 - QuarterInch
                If hasAdjacentFlexiblePavement = 1 Then
                    ptTryLine = New Point2d(PtArrayPave(4).Offset, PtArrayPave(4).Elevation)
                    ptTryLineEnd = New Point2d(PtArrayPave(4).Offset + RunR * Mult, PtArrayPave(4).Elevation + RunR * LaneSlope)
                    mySlopeLine = New Line2d(ptTryLine, ptTryLineEnd)
                    ptTryLineBase = New Point2d(PtArrayCurb(0).Offset, PtArrayCurb(0).Elevation)
                    ptTryLineBaseEnd = New Point2d(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation)
                    myBaseExtLine = New Line2d(ptTryLineBase, ptTryLineBaseEnd)
                    pts = mySlopeLine.IntersectWith(myBaseExtLine)
                    PtArrayPave(3) = points.Add(pts(0).X, pts(0).Y, String.Empty)
                Else
                    ' Dropping DepPave1 - 1/48 from the lip puts this corner DepPave1 below the
                    ' lane edge. With the defaults, -0.2608 - 0.104 gives about -0.365.
                    PtArrayPave(3) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation - RiseR, String.Empty)
                End If
            End If
        End If

        'link things as needed
        functionExitCode = ConnectPoints(PtArrayPave, LnkArrayPave, corridorState)
        ' Link 0 runs from the inside edge to the outside edge, which is the lane's finished
        ' surface. Lanes wider than 6 also get the slope label code.
        LnkArrayPave(0).Codes.Add(FDOTSAUtilities.FormatCodes(CodeFinishGrade, ","))
        If LaneWidth > 6 Then
            LnkArrayPave(0).Codes.Add(CodeLinkSlopeLabelDefault)
        End If
        ArrayLastIndex = LnkArrayPave.Length - 1
        ' The link just before the closing link is pavement 1's bottom: 3 to 4 in the five-point
        ' shape, and 2 to 3 in the four-point shape.
        LnkArrayPave(ArrayLastIndex - 1).Codes.Add(FDOTSAUtilities.FormatCodes(CodePavement1, ","))

        MyCorridorShape = shapes.Add(LnkArrayPave, FDOTSAUtilities.FormatCodes(CodePavement1, ","))

        RunR = 0.0 : RiseR = 0.0

        '5. Region Curb
        If BitBahind = True Then
            'draw points and links
            RunR = FndCurbDef.Lip
            RiseR = FndCurbDef.Lip * LaneSlope
            ' For a rising lane the curb is built forward from the lip. The gutter point continues
            ' the lane slope for Lip horizontally; for example, type 0 at slope 0.02 rises 7/12 ×
            ' 0.02 ≈ 0.0117.
            PtArrayCurb(1) = points.Add(PtArrayCurb(0).Offset + RunR * Mult, PtArrayCurb(0).Elevation + RiseR, FDOTSAUtilities.FormatCodes(CodeGutter, ","))
            ' The face point sits Gutter - Top beyond the gutter and Face - TopDep above it. The
            ' back point sits Gutter beyond and Face above, so Top is the width of the curb top
            ' and TopDep its drop toward the face.
            RunR = FndCurbDef.Gutter - FndCurbDef.Top
            RiseR = FndCurbDef.Face - FndCurbDef.TopDep
            PtArrayCurb(2) = points.Add(PtArrayCurb(1).Offset + RunR * Mult, PtArrayCurb(1).Elevation + RiseR, FDOTSAUtilities.FormatCodes(CodeFace, ","))
            PtArrayCurb(3) = points.Add(PtArrayCurb(1).Offset + (FndCurbDef.Gutter * Mult), PtArrayCurb(1).Elevation + (FndCurbDef.Face), FDOTSAUtilities.FormatCodes(CodeBack, ","))
            ' The bottom back corner is Bottom away from the lip point, at the curb bottom level
            ' held in PtEtw.
            PtArrayCurb(4) = points.Add(PtArrayCurb(0).Offset + (FndCurbDef.Bottom * Mult), PtEtw.Elevation, String.Empty)
        Else
            'draw points and links
            PtArrayCurb(4) = points.Add(PtArrayCurb(0).Offset + (FndCurbDef.Bottom * Mult), PtEtw.Elevation, String.Empty)
            ' For a falling lane the curb is built backward from the bottom back corner just
            ' placed. For type 2 with the lip at offset 12 and the curb bottom at -0.886, the
            ' points are back corner (14, -0.886), back top (14, 0.114), face (13.5, 0.114) and
            ' gutter (about 13.333, -0.386).
            PtArrayCurb(3) = points.Add(PtArrayCurb(4).Offset, PtArrayCurb(4).Elevation + FndCurbDef.Back, FDOTSAUtilities.FormatCodes(CodeBack, ","))
            PtArrayCurb(2) = points.Add(PtArrayCurb(3).Offset - (FndCurbDef.Top * Mult), PtArrayCurb(3).Elevation - FndCurbDef.TopDep, FDOTSAUtilities.FormatCodes(CodeFace, ","))
            PtArrayCurb(1) = points.Add(PtArrayCurb(3).Offset - ((FndCurbDef.Gutter) * Mult), PtArrayCurb(3).Elevation - FndCurbDef.Face, FDOTSAUtilities.FormatCodes(CodeGutter, ","))
        End If

        'link things as needed
        functionExitCode = ConnectPoints(PtArrayCurb, LnkArrayCurb, corridorState)
        ' Links 0 to 2 run lip to gutter, gutter to face, and face to back, forming the curb's
        ' visible top, so each carries the top codes.
        LnkArrayCurb(0).Codes.Add(FDOTSAUtilities.FormatCodes(CodeTop, ","))
        LnkArrayCurb(1).Codes.Add(FDOTSAUtilities.FormatCodes(CodeTop, ","))
        LnkArrayCurb(2).Codes.Add(FDOTSAUtilities.FormatCodes(CodeTop, ","))

        MyCorridorShape = shapes.Add(LnkArrayCurb, FDOTSAUtilities.FormatCodes(CodeCurb, ","))

        '6. Region Asphalt (pavement 2)
        If BitBahind = True Then
            ' Pavement 2 hangs DepPave2 below pavement 1's bottom. When pavement 1 already reaches
            ' the curb bottom, pavement 2 is a plain offset of that bottom.
            If DepPave1 = FrontCurbHeight Then
                PtArrayPave2(0) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                PtArrayPave2(1) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation, String.Empty)
                PtArrayPave2(2) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation - DepPave2, String.Empty)
                PtArrayPave2(3) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation - DepPave2, String.Empty)

            ElseIf DepPave1 < FrontCurbHeight Then
                ' RiseR is the combined depth of both pavements. Comparing it with the front
                ' height tells whether pavement 2 stops above, at or below the curb bottom.
                RiseR = DepPave1 + DepPave2
                If RiseR < FrontCurbHeight Then
                    PtArrayPave2(0) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                    PtArrayPave2(1) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation, String.Empty)
                    PtArrayPave2(3) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation - DepPave2, String.Empty)
                    If hasAdjacentFlexiblePavement = 1 Then
                        ' As in pavement 1's flexible case, the bottom runs parallel to the lane
                        ' and ends where it meets the curb front line.
                        ptTryLine = New Point2d(PtArrayPave2(3).Offset, PtArrayPave2(3).Elevation)
                        ptTryLineEnd = New Point2d(PtArrayPave2(3).Offset + (LaneWidth + 1) * Mult, PtArrayPave2(3).Elevation + (LaneWidth + 1) _
                                                                  * LaneSlope)
                        mySlopeLine = New Line2d(ptTryLine, ptTryLineEnd)
                        ptTryLineBase = New Point2d(PtArrayCurb(0).Offset, PtArrayCurb(0).Elevation)
                        ptTryLineBaseEnd = New Point2d(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation)
                        myBaseExtLine = New Line2d(ptTryLineBase, ptTryLineBaseEnd)
                        pts = mySlopeLine.IntersectWith(myBaseExtLine)
                        PtArrayPave2(2) = points.Add(pts(0).X, pts(0).Y, String.Empty)
                    Else
                        PtArrayPave2(2) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation - DepPave2, String.Empty)
                    End If
                ElseIf RiseR = FrontCurbHeight Then
                    PtArrayPave2(0) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                    PtArrayPave2(1) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation, String.Empty)
                    ' The outer bottom corner is exactly the curb bottom point.
                    PtArrayPave2(2) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                    PtArrayPave2(3) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation - DepPave2, String.Empty)
                ElseIf RiseR > FrontCurbHeight Then
                    ' Pavement 2 reaches below the curb bottom, so it needs a fifth point. It
                    ' follows the curb front down to PtArrayCurb(5), then drops the excess RiseR -
                    ' FrontCurbHeight vertically; for example, 0.625 of pavement against a front
                    ' height of 0.5 drops 0.125.
                    ReDim Preserve PtArrayPave2(4)
                    ReDim LnkArrayPave2(4)
                    PtArrayPave2(0) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                    PtArrayPave2(1) = points.Add(PtArrayPave(2).Offset, PtArrayPave(2).Elevation, String.Empty)
                    PtArrayPave2(2) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                    PtArrayPave2(3) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation - (RiseR - FrontCurbHeight), String.Empty)
                    PtArrayPave2(4) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation - DepPave2, String.Empty)
                End If
            End If

        Else
            ' These are the same cases as above, except pavement 1's outer side starts at the lip
            ' 1/48 below the lane edge. Point indexes therefore shift up by one, and the quarter
            ' inch is taken off the combined depth.
            If DepPave1 - QuarterInch = FrontCurbHeight Then
                PtArrayPave2(0) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation, String.Empty)
                PtArrayPave2(1) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                PtArrayPave2(2) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation - DepPave2, String.Empty)
                PtArrayPave2(3) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation - DepPave2, String.Empty)

            ElseIf DepPave1 - QuarterInch < FrontCurbHeight Then
                RiseR = DepPave1 + DepPave2 - QuarterInch
                ' With the defaults, 0.125 + 0.5 - 1/48 ≈ 0.604 is below 0.625, so pavement 2's
                ' bottom stays above the curb bottom and this branch runs.
                If RiseR < FrontCurbHeight Then
                    PtArrayPave2(0) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation, String.Empty)
                    PtArrayPave2(1) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                    PtArrayPave2(3) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation - DepPave2, String.Empty)
                    If hasAdjacentFlexiblePavement = 1 Then
                        ptTryLine = New Point2d(PtArrayPave2(3).Offset, PtArrayPave2(3).Elevation)
                        ptTryLineEnd = New Point2d(PtArrayPave2(3).Offset + (LaneWidth + 1) * Mult, PtArrayPave2(3).Elevation + (LaneWidth + 1) _
                                                              * LaneSlope)
                        mySlopeLine = New Line2d(ptTryLine, ptTryLineEnd)
                        ptTryLineBase = New Point2d(PtArrayCurb(0).Offset, PtArrayCurb(0).Elevation)
                        ptTryLineBaseEnd = New Point2d(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation)
                        myBaseExtLine = New Line2d(ptTryLineBase, ptTryLineBaseEnd)
                        pts = mySlopeLine.IntersectWith(myBaseExtLine)
                        PtArrayPave2(2) = points.Add(pts(0).X, pts(0).Y, String.Empty)
                    Else
                        PtArrayPave2(2) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation - DepPave2, String.Empty)
                    End If
                ElseIf RiseR = FrontCurbHeight Then
                    PtArrayPave2(0) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation, String.Empty)
                    PtArrayPave2(1) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                    PtArrayPave2(2) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                    PtArrayPave2(3) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation - DepPave2, String.Empty)
                ElseIf RiseR > FrontCurbHeight Then
                    ReDim Preserve PtArrayPave2(4)
                    ReDim LnkArrayPave2(4)
                    PtArrayPave2(0) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation, String.Empty)
                    PtArrayPave2(1) = points.Add(PtArrayPave(3).Offset, PtArrayPave(3).Elevation, String.Empty)
                    PtArrayPave2(2) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                    PtArrayPave2(3) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation - (RiseR - FrontCurbHeight), String.Empty)
                    PtArrayPave2(4) = points.Add(PtArrayPave(4).Offset, PtArrayPave(4).Elevation - DepPave2, String.Empty)
                End If
            End If
        End If

        functionExitCode = ConnectPoints(PtArrayPave2, LnkArrayPave2, corridorState)
        ArrayLastIndex = LnkArrayPave2.Length - 1
        ' In both the four-point and five-point shapes, the link just before the closing link is
        ' pavement 2's bottom.
        LnkArrayPave2(ArrayLastIndex - 1).Codes.Add(FDOTSAUtilities.FormatCodes(CodePavement2, ","))

        MyCorridorShape = shapes.Add(LnkArrayPave2, FDOTSAUtilities.FormatCodes(CodePavement2, ","))

        '7. Region Base
        elevdelta = 0.0
        'total pavement depth compared to the front curb height
        If BitBahind = True Then
            ' elevdelta is how far the pavement bottom at the inside edge lies from the curb
            ' bottom level; with the defaults it is |0.604 - 0.625| ≈ 0.0208.
            RiseR = DepPave1 + DepPave2
            elevdelta = Math.Abs(RiseR - FrontCurbHeight)
        Else
            RiseR = DepPave1 + DepPave2 - QuarterInch
            elevdelta = Math.Abs(RiseR - FrontCurbHeight)
        End If

        ' RunR reaches from under the curb front past the base extension. This is long enough for
        ' the horizontal trial line to cross the vertical at point 4 whether or not the curb front
        ' was moved back 0.125.
        RunR = FndCurbDef.Bottom + WidthTransition + 1

        ' Pavement 1 is measured as in regions 4 and 6: from the curb front, a quarter inch down when the lane falls to it.
        If DepPave1 - If(BitBahind, 0.0, QuarterInch) <= FrontCurbHeight Then
            ' Eight-point base outline in order: inside pavement bottom, outer pavement bottom,
            ' curb bottom front, curb bottom back, the extension point, the corner below it, the
            ' point below the curb front, and the point below the inside edge.
            If RiseR < FrontCurbHeight Then
                'pavement layers end above the curb bottom
                PtArrayBaseSlab(0) = points.Add(PtArrayPave2(3).Offset, PtArrayPave2(3).Elevation, CodePointEdgeOfBaseDefault)
                PtArrayBaseSlab(1) = points.Add(PtArrayPave2(2).Offset, PtArrayPave2(2).Elevation, String.Empty)
                PtArrayBaseSlab(2) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                PtArrayBaseSlab(3) = points.Add(PtArrayCurb(4).Offset, PtArrayCurb(4).Elevation, String.Empty)
                PtArrayBaseSlab(4) = points.Add(PtArrayCurb(4).Offset + WidthTransition * Mult, PtArrayCurb(4).Elevation, CodePointEdgeOfBaseDefault)
                PtArrayBaseSlab(6) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation - DepBase, String.Empty)
                ' Point 7 drops by DepBase plus elevdelta, so it sits as deep below the lane top
                ' as point 6 sits below the lane edge. That depth is FrontCurbHeight + DepBase for
                ' a rising lane and 1/48 more for a falling one, so the base bottom runs parallel
                ' to the lane.
                PtArrayBaseSlab(7) = points.Add(PtArrayPave2(3).Offset, PtArrayPave2(3).Elevation - DepBase - elevdelta, String.Empty)

                ' A horizontal line through point 6 crossed with a vertical line down from point 4
                ' gives point 5 at point 4's offset and point 6's elevation, so the base bottom
                ' runs level out to below the extension.
                ptTryLine = New Point2d(PtArrayBaseSlab(6).Offset, PtArrayBaseSlab(6).Elevation)
                ptTryLineEnd = New Point2d(PtArrayBaseSlab(6).Offset + RunR * Mult, PtArrayBaseSlab(6).Elevation)
                mySlopeLine = New Line2d(ptTryLine, ptTryLineEnd)
                ptTryLineBase = New Point2d(PtArrayBaseSlab(4).Offset, PtArrayBaseSlab(4).Elevation)
                ptTryLineBaseEnd = New Point2d(PtArrayBaseSlab(4).Offset, PtArrayBaseSlab(4).Elevation - DepBase - 1)
                myBaseExtLine = New Line2d(ptTryLineBase, ptTryLineBaseEnd)
                pts = mySlopeLine.IntersectWith(myBaseExtLine)
                PtArrayBaseSlab(5) = points.Add(pts(0).X, pts(0).Y, String.Empty)

            ElseIf RiseR = FrontCurbHeight Then
                'pavement layers end at the curb bottom
                ReDim Preserve PtArrayBaseSlab(6)
                ' Seven points: with no pavement step at the curb bottom, the extension corner
                ' drops straight by DepBase, and the whole base bottom is a plain DepBase offset
                ' of the base top.
                ReDim LnkArrayBaseSlab(6)
                PtArrayBaseSlab(0) = points.Add(PtArrayPave2(3).Offset, PtArrayPave2(3).Elevation, CodePointEdgeOfBaseDefault)
                PtArrayBaseSlab(1) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                PtArrayBaseSlab(2) = points.Add(PtArrayCurb(4).Offset, PtArrayCurb(4).Elevation, String.Empty)
                PtArrayBaseSlab(3) = points.Add(PtArrayCurb(4).Offset + WidthTransition * Mult, PtArrayCurb(4).Elevation, CodePointEdgeOfBaseDefault)
                PtArrayBaseSlab(4) = points.Add(PtArrayBaseSlab(3).Offset, PtArrayBaseSlab(3).Elevation - DepBase, String.Empty)
                PtArrayBaseSlab(5) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation - DepBase, String.Empty)
                PtArrayBaseSlab(6) = points.Add(PtArrayPave2(3).Offset, PtArrayPave2(3).Elevation - DepBase, String.Empty)

            ElseIf RiseR > FrontCurbHeight Then
                'pavement layers cut into the base below the curb bottom
                ' ArrayLastIndex is still pavement 2's: 4, or 3 when pavement 1 ends at the curb bottom (four points).
                PtArrayBaseSlab(0) = points.Add(PtArrayPave2(ArrayLastIndex).Offset, PtArrayPave2(ArrayLastIndex).Elevation, CodePointEdgeOfBaseDefault)
                PtArrayBaseSlab(1) = points.Add(PtArrayPave2(ArrayLastIndex - 1).Offset, PtArrayPave2(ArrayLastIndex - 1).Elevation, String.Empty)
                PtArrayBaseSlab(2) = points.Add(PtArrayCurb(5).Offset, PtArrayCurb(5).Elevation, String.Empty)
                PtArrayBaseSlab(3) = points.Add(PtArrayCurb(4).Offset, PtArrayCurb(4).Elevation, String.Empty)
                PtArrayBaseSlab(4) = points.Add(PtArrayCurb(4).Offset + WidthTransition * Mult, PtArrayCurb(4).Elevation, CodePointEdgeOfBaseDefault)
                ' Here points 6 and 7 sit DepBase under pavement 2's two bottom corners, without
                ' elevdelta, because the pavement already reaches below the curb bottom.
                PtArrayBaseSlab(6) = points.Add(PtArrayPave2(ArrayLastIndex - 1).Offset, PtArrayPave2(ArrayLastIndex - 1).Elevation - DepBase, String.Empty)
                PtArrayBaseSlab(7) = points.Add(PtArrayPave2(ArrayLastIndex).Offset, PtArrayPave2(ArrayLastIndex).Elevation - DepBase, String.Empty)

                ptTryLine = New Point2d(PtArrayBaseSlab(6).Offset, PtArrayBaseSlab(6).Elevation)
                ptTryLineEnd = New Point2d(PtArrayBaseSlab(6).Offset + RunR * Mult, PtArrayBaseSlab(6).Elevation)
                mySlopeLine = New Line2d(ptTryLine, ptTryLineEnd)
                ptTryLineBase = New Point2d(PtArrayBaseSlab(4).Offset, PtArrayBaseSlab(4).Elevation)
                ptTryLineBaseEnd = New Point2d(PtArrayBaseSlab(4).Offset, PtArrayBaseSlab(4).Elevation - (elevdelta + 1))
                myBaseExtLine = New Line2d(ptTryLineBase, ptTryLineBaseEnd)
                pts = mySlopeLine.IntersectWith(myBaseExtLine)
                PtArrayBaseSlab(5) = points.Add(pts(0).X, pts(0).Y, String.Empty)
            End If
        End If

        functionExitCode = ConnectPoints(PtArrayBaseSlab, LnkArrayBaseSlab, corridorState)
        ArrayLastIndex = LnkArrayBaseSlab.Length - 1
        If DepSub > 0 Then
            ' The two links before the closing link form the base bottom: 5-6 and 6-7 for eight
            ' points, or 4-5 and 5-6 for seven. They carry the base code when a subbase lies
            ' below, and the bottom code when the base is the lowest layer.
            LnkArrayBaseSlab(ArrayLastIndex - 1).Codes.Add(FDOTSAUtilities.FormatCodes(CodeBase, ","))
            LnkArrayBaseSlab(ArrayLastIndex - 2).Codes.Add(FDOTSAUtilities.FormatCodes(CodeBase, ","))
        Else
            LnkArrayBaseSlab(ArrayLastIndex - 1).Codes.Add(FDOTSAUtilities.FormatCodes(CodeBottom, ","))
            LnkArrayBaseSlab(ArrayLastIndex - 2).Codes.Add(FDOTSAUtilities.FormatCodes(CodeBottom, ","))
        End If

        MyCorridorShape = shapes.Add(LnkArrayBaseSlab, FDOTSAUtilities.FormatCodes(CodeBase, ","))

        '8. Region Subbase
        'the subbase hangs below the last three points of the base
        If DepSub > 0 Then
            ' The last three base points, in order, are the bottom corners under the inside edge,
            ' under the curb front and under the extension. The subbase copies them and hangs a
            ' strip DepSub deep below them.
            ArrayLastIndex = PtArrayBaseSlab.Length - 1
            PtArraySubBase(0) = points.Add(PtArrayBaseSlab(ArrayLastIndex).Offset, PtArrayBaseSlab(ArrayLastIndex).Elevation, String.Empty)
            PtArraySubBase(1) = points.Add(PtArrayBaseSlab(ArrayLastIndex - 1).Offset, PtArrayBaseSlab(ArrayLastIndex - 1).Elevation, String.Empty)
            PtArraySubBase(2) = points.Add(PtArrayBaseSlab(ArrayLastIndex - 2).Offset, PtArrayBaseSlab(ArrayLastIndex - 2).Elevation, String.Empty)
            PtArraySubBase(3) = points.Add(PtArrayBaseSlab(ArrayLastIndex - 2).Offset, PtArrayBaseSlab(ArrayLastIndex - 2).Elevation - DepSub, String.Empty)
            PtArraySubBase(4) = points.Add(PtArrayBaseSlab(ArrayLastIndex - 1).Offset, PtArrayBaseSlab(ArrayLastIndex - 1).Elevation - DepSub, String.Empty)

            PtArraySubBase(5) = points.Add(PtArrayBaseSlab(ArrayLastIndex).Offset, PtArrayBaseSlab(ArrayLastIndex).Elevation - DepSub, String.Empty)

            functionExitCode = ConnectPoints(PtArraySubBase, LnkArraySubBase, corridorState)
            ' Links 3 and 4 run along the lowered copy, which is the subbase bottom; links 2 and 5
            ' are its vertical ends.
            LnkArraySubBase(3).Codes.Add(FDOTSAUtilities.FormatCodes(CodeBottom, ","))
            LnkArraySubBase(4).Codes.Add(FDOTSAUtilities.FormatCodes(CodeBottom, ","))

            MyCorridorShape = shapes.Add(LnkArraySubBase, FDOTSAUtilities.FormatCodes(CodeSubBase, ","))
        End If

        'update output param displayed
        paramdbl.Add("Slope", LaneSlope) 'update value
        ' These calls, together with the Slope call just above, store the values actually drawn,
        ' so the display-only outputs show, for example, a superelevated or target-derived slope
        ' instead of the input.
        paramdbl.Add("DepthPavement1", DepPave1) 'update value
        paramdbl.Add("DepthPavement2", DepPave2) 'update value
        paramdbl.Add("DepthBase", DepBase) 'update value
        paramdbl.Add("DepthSubBase", DepSub) 'update value
        paramdbl.Add("WidthExtensionBaseOutside", WidthTransition) 'update value

    End Sub
    ''' <summary>
    ''' Holds the curb outline for one CurbType. Lip, Gutter, Top and Bottom are horizontal runs;
    ''' Face, Back and TopDep are vertical rises; FntTyp and FntMin are front heights.
    ''' </summary>
    Structure CurbDimensions
        Public Lip, FntTyp, FntMin, Bottom, Back, Top, TopDep, Face, Gutter As Double
    End Structure
    ''' <summary>
    ''' Returns -1 for a slope that is not positive; DrawImplement calls this only when LaneSlope
    ''' &gt; 0, so that value does not reach it.
    ''' </summary>
    Function GetFrontCurbHeightFromSlope(slopeAdjLane As Double, lipDeltaX As Double, face As Double, back As Double) As Double
        'slope>0 slope goes up from lane downstream to shoulder upstream.
        If slopeAdjLane <= 0 Then
            Return -1.0
        End If
        ' The result is the lip's rise along the lane plus the face height minus the back height,
        ' returned as an absolute value. For example, type 1 at slope 0.04 gives 0.06 + 5/12 -
        ' 11/12 = -0.44, so 0.44 is returned, and the caller raises it to FntMin 0.5.
        Dim laneLipHeight As Double = slopeAdjLane * lipDeltaX
        Dim FntCurbHiDflt As Double = laneLipHeight + face - back
        Return Math.Abs(FntCurbHiDflt) 'if FntCurbHi<minFnt the caller uses FntMin for FntCurbHi
    End Function
    ''' <summary>
    ''' Links each point to the next and closes the loop from the last point back to the first, so n
    ''' points give n links that form a closed outline for shapes.Add. Mismatched lengths record an
    ''' error and return -1 without adding any links.
    ''' </summary>
    Function ConnectPoints(PtAry As Point(), ByRef LnkAry As Link(), corridorState As Autodesk.Civil.Runtime.CorridorState) As Integer
        If PtAry.Length <> LnkAry.Length Then
            FDOTSAUtilities.RecordError(corridorState, CorridorError.ParameterNotFound,
                 "Mismatched point and link arrays ", "PELTELINLaneWithCG")
            Return -1
        End If
        Dim links = corridorState.Links
        For i = 0 To PtAry.Length - 1
            If i = PtAry.Length - 1 Then
                LnkAry(i) = links.Add(PtAry(i), PtAry(0), String.Empty)
                Exit For
            End If
            LnkAry(i) = links.Add(PtAry(i), PtAry(i + 1), String.Empty)
        Next
        Return 0 'success
    End Function
End Class
