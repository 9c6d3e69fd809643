' Builds a Civil 3D corridor subassembly for a sidewalk, with an optional roadside ditch in front
' and an optional handrail post over a deepened back edge. The framework calls
' GetLogicalNamesImplement and GetInputParametersImplement to register four targets and the input
' and code parameters. It then calls DrawImplement for each evaluation, which reads those same
' names back and falls back to the class constants when a read throws. DrawImplement first works
' out default sidewalk offsets and elevations from widths and slopes. Outside Layout mode, it lets
' resolved front and back offset and elevation targets replace them, then adds points, links and
' shapes in a fixed order.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific
Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities

''' <summary>
''' Sidewalk subassembly; each evaluation's state lives in DrawImplement's locals, while the code
''' fields below are only read.
''' </summary>
Public Class MileVio
    Inherits SATemplate


    'Parameters 
    '----------
    '[Double]GradeSlope
    '[Double]GradeSlopeWidth
    '[Double]FrontSlope [ft/ft]
    '[Double]FrontSlopeWidth
    '[Double]DitchBottomWidth
    '[Double]BackSlope [ft/ft]
    '[Double]BackSlopeWidth
    '[Double]InsideSlope
    '[Double]InsideWidth
    '[Double]OutsideSlope
    '[Double]OutsideWidth
    '[Double]SidewalkDepth
    '[Double]SidewalkWidth
    '[Double]SidewalkSlope
    '[Double]RailHeight
    '[Long]Side
    '[Long]DrawRail
    '[Long]DrawDitch

    'Parameter Names 
    '----------Input Parameters
    'Double -> GradeSlope
    'Double -> GradeSlopeWidth
    'Double -> FrontSlope
    'Double -> FrontSlopeWidth
    'Double -> DitchBottomWidth
    'Double -> BackSlope
    'Double -> BackSlopeWidth
    'Double -> InsideSlope
    'Double -> InsideWidth
    'Double -> OutsideSlope
    'Double -> OutsideWidth
    'Double -> SidewalkDepth
    'Double -> SidewalkWidth
    'Double -> SidewalkSlope
    'Double -> RailHeight
    'Long -> Side
    'Long -> DrawRail
    'Long -> DrawDitch

    '----------Target Parameters
    'Long -> FSWKOffsetTarget
    'Long -> BSWKOffsetTarget
    'Long -> FSWKProfileTarget
    'Long -> BSWKProfileTarget


    'Defaults
    Private Const Side As Integer = 0
    ''' <summary>
    ''' These fallback values serve as registered parameter defaults and as the value DrawImplement
    ''' uses when a read fails; Side 0 is the default side, and slopes are rise over run, so -0.03
    ''' drops 0.03 for each unit of width.
    ''' </summary>
    Private Const GradeSlope As Double = -0.03
    Private Const GradeSlopeWidth As Double = 1.0
    Private Const FrontSlope As Double = -0.25
    Private Const FrontSlopeWidth As Double = 1.0
    Private Const DitchBottomWidth As Double = 1.0
    Private Const BackSlope As Double = 0.25
    Private Const BackSlopeWidth As Double = 1.0
    Private Const InsideSlope As Double = 0.02
    Private Const InsideWidth As Double = 3.0
    Private Const OutsideSlope As Double = 0.02
    Private Const OutsideWidth As Double = 2.0
    Private Const SidewalkDepth As Double = 0.33
    Private Const SidewalkWidth As Double = 5.0
    Private Const SidewalkSlope As Double = 0.02
    Private Const RailHeight As Double = 3.5
    ''' <summary>
    ''' DrawRail and DrawDitch act as flags: DrawImplement draws the rail or the ditch only when the
    ''' value is greater than zero, so the defaults of 0 draw neither.
    ''' </summary>
    Private Const DrawRail As Long = 0
    Private Const DrawDitch As Long = 0

    'Point Codes
    Private PointCodeTopInside As String = Codes.SidewalkIn.Code
    ''' <summary>
    ''' The top inside and outside codes are exposed as string parameters and can gain user codes in
    ''' front, while the back-of-bottom and rail codes are applied as they stand.
    ''' </summary>
    Private PointCodeTopOutside As String = Codes.SidewalkOut.Code
    Private PointCodeBackOfBottom As String = Codes.BSWK_Bottom.Code
    Private PointCodeRail As String = Codes.Rail.Code
    Private PointCodeEmpty As String = String.Empty
    'Data CL Ground Link Codes
    Private LinkCodeTop As String = Codes.Top.Code & "," & Codes.Sidewalk.Code
    ''' <summary>
    ''' LinkCodeRemaining and LinkCodeDatum hold the same code, but only LinkCodeRemaining is
    ''' registered as a parameter, so the two notch links drawn with LinkCodeDatum never carry user
    ''' codes.
    ''' </summary>
    Private LinkCodeGround As String = Codes.Sod.Code & "," & Codes.Top.Code & "," & Codes.Datum.Code
    Private LinkCodeRemaining As String = Codes.Datum.Code
    Private LinkCodeDatum As String = Codes.Datum.Code
    Private LinkCodeEmpty As String = String.Empty
    'Shape Codes
    Private ShapeCodeSidewalk As String = Codes.Sidewalk.Code
    ''' <summary>
    ''' Both shape codes are registered as string parameters and extended in the same way as the
    ''' point and link codes.
    ''' </summary>
    Private ShapeCodeHandrail As String = Codes.Rail.Code

    ''' <summary>
    ''' Registers the four optional targets after the base ones; the names must match the keys
    ''' DrawImplement reads, and front and back pairs share display names, told apart only by offset
    ''' versus elevation type.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)

        MyBase.GetLogicalNamesImplement(corridorState)

        With corridorState.ParamsLong
            Dim param As ParamLong

            'Add Offset and Profile Targets
            param = .Add("FSWKOffsetTarget", ParamLogicalNameType.OffsetTarget)
            param.DisplayName = "Front of Sidewalk"
            param = .Add("BSWKOffsetTarget", ParamLogicalNameType.OffsetTarget)
            param.DisplayName = "Back of Sidewalk"
            param = .Add("FSWKProfileTarget", ParamLogicalNameType.ElevationTarget)
            param.DisplayName = "Front of Sidewalk"
            param = .Add("BSWKProfileTarget", ParamLogicalNameType.ElevationTarget)
            param.DisplayName = "Back of Sidewalk"
        End With

    End Sub

    ''' <summary>
    ''' Registers every input with its class-constant default; each key must match the string
    ''' DrawImplement reads, because a mismatched name makes that read throw and silently fall back
    ''' to the constant.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsDouble
            'Note that default value do not work for subassemblies on a profile

            'Add the double parameters
            .Add("GradeSlope", GradeSlope)
            .Add("GradeSlopeWidth", GradeSlopeWidth)
            .Add("FrontSlope", FrontSlope)
            .Add("FrontSlopeWidth", FrontSlopeWidth)
            .Add("DitchBottomWidth", DitchBottomWidth)
            .Add("BackSlope", BackSlope)
            .Add("BackSlopeWidth", BackSlopeWidth)
            .Add("InsideSlope", InsideSlope)
            .Add("InsideWidth", InsideWidth)
            .Add("OutsideSlope", OutsideSlope)
            .Add("OutsideWidth", OutsideWidth)
            .Add("SidewalkDepth", SidewalkDepth)
            .Add("SidewalkWidth", SidewalkWidth)
            .Add("SidewalkSlope", SidewalkSlope)
            .Add("RailHeight", RailHeight)
        End With

        ' Side, DrawRail and DrawDitch are long parameters; DrawImplement narrows them into
        ' Integer locals.
        With corridorState.ParamsLong
            'Add the integer parameters
            .Add("Side", Side)
            .Add("DrawRail", DrawRail)
            .Add("DrawDitch", DrawDitch)
        End With

        ' DrawImplement puts a user-entered value for any of these before the built-in field code,
        ' separated by a comma.
        With corridorState.ParamsString
            'Add the string parameters
            .Add("PointCodeTopInside", PointCodeTopInside)
            .Add("PointCodeTopOutside", PointCodeTopOutside)
            .Add("LinkCodeTop", LinkCodeTop)
            .Add("LinkCodeGround", LinkCodeGround)
            .Add("LinkCodeRemaining", LinkCodeRemaining)
            .Add("ShapeCodeSidewalk", ShapeCodeSidewalk)
            .Add("ShapeCodeHandrail", ShapeCodeHandrail)
        End With

    End Sub
    ''' <summary>
    ''' Adds no outputs of its own beyond those of the base class.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetOutputParametersImplement(corridorState)

    End Sub

    ''' <summary>
    ''' Draws one section: reads parameters, works out the sidewalk front offset and elevation
    ''' (ITWOff, ITWEle) and the sidewalk run and rise (SWOff, SWEle), lets targets replace them,
    ''' then adds the optional ditch, the sidewalk points, and either a notched slab with handrail
    ''' or a plain slab.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        With corridorState
            Dim paramD As ParamDoubleCollection = .ParamsDouble
            Dim paramL As ParamLongCollection = .ParamsLong
            Dim paramS As ParamStringCollection = .ParamsString
            Dim Points As PointCollection = .Points
            Dim Links As LinkCollection = .Links
            Dim Shapes As ShapeCollection = .Shapes
            Dim paramOffsetTarget As ParamOffsetTargetCollection = .ParamsOffsetTarget
            Dim paramElevTarget As ParamElevationTargetCollection = .ParamsElevationTarget

            'Create outputs
            Dim containerTopPoint(1) As Autodesk.Civil.DatabaseServices.Point

            'Local parameter variables
            Dim sideValue As Integer
            ' Side 0 keeps offsets positive; any other value mirrors the section by flipping the
            ' sign of every horizontal step through sideNormalizer.
            Try
                sideValue = paramL.Value("Side")
            Catch ex As Exception
                sideValue = MileVio.Side
            End Try
            Dim sideNormalizer As Integer
            If sideValue = 0 Then
                sideNormalizer = 1
            Else
                sideNormalizer = -1
            End If
            'Fetch parameters
            Dim GradeSlope As Double
            ' Each local shadows the class constant of the same name, which is why the fallbacks
            ' are qualified with MileVio; a read that throws leaves that value at its constant.
            Try
                GradeSlope = paramD.Value("GradeSlope")
            Catch ex As Exception
                GradeSlope = MileVio.GradeSlope
            End Try
            Dim GradeSlopeWidth As Double
            Try
                GradeSlopeWidth = paramD.Value("GradeSlopeWidth")
            Catch ex As Exception
                GradeSlopeWidth = MileVio.GradeSlopeWidth
            End Try
            Dim FrontSlope As Double
            Try
                ' Every elevation step adds width times slope whatever the side, so the slope's
                ' own sign, not the side, decides whether a segment rises or falls.
                FrontSlope = paramD.Value("FrontSlope") 'ft/ft
            Catch ex As Exception
                FrontSlope = MileVio.FrontSlope
            End Try
            Dim FrontSlopeWidth As Double
            Try
                FrontSlopeWidth = paramD.Value("FrontSlopeWidth")
            Catch ex As Exception
                FrontSlopeWidth = MileVio.FrontSlopeWidth
            End Try
            Dim DitchBottomWidth As Double
            Try
                DitchBottomWidth = paramD.Value("DitchBottomWidth")
            Catch ex As Exception
                DitchBottomWidth = MileVio.DitchBottomWidth
            End Try
            Dim BackSlope As Double
            Try
                BackSlope = paramD.Value("BackSlope")  'ft/ft
            Catch ex As Exception
                BackSlope = MileVio.BackSlope
            End Try
            Dim BackSlopeWidth As Double
            Try
                BackSlopeWidth = paramD.Value("BackSlopeWidth")
            Catch ex As Exception
                BackSlopeWidth = MileVio.BackSlopeWidth
            End Try
            Dim InsideSlope As Double
            Try
                InsideSlope = paramD.Value("InsideSlope")
            Catch ex As Exception
                InsideSlope = MileVio.InsideSlope
            End Try
            Dim InsideWidth As Double
            Try
                InsideWidth = paramD.Value("InsideWidth")
            Catch ex As Exception
                InsideWidth = MileVio.InsideWidth
            End Try
            Dim OutsideSlope As Double
            Try
                OutsideSlope = paramD.Value("OutsideSlope")
            Catch ex As Exception
                OutsideSlope = MileVio.OutsideSlope
            End Try
            Dim OutsideWidth As Double
            Try
                OutsideWidth = paramD.Value("OutsideWidth")
            Catch ex As Exception
                OutsideWidth = MileVio.OutsideWidth
            End Try
            Dim SidewalkDepth As Double
            Try
                SidewalkDepth = paramD.Value("SidewalkDepth")   '0.33 ft
            Catch ex As Exception
                SidewalkDepth = MileVio.SidewalkDepth
            End Try
            Dim SidewalkWidth As Double
            Try
                SidewalkWidth = paramD.Value("SidewalkWidth")
            Catch ex As Exception
                SidewalkWidth = MileVio.SidewalkWidth
            End Try
            Dim SidewalkSlope As Double
            Try
                SidewalkSlope = paramD.Value("SidewalkSlope")
            Catch ex As Exception
                SidewalkSlope = MileVio.SidewalkSlope
            End Try
            Dim RailHeight As Double
            Try
                RailHeight = paramD.Value("RailHeight")
            Catch ex As Exception
                RailHeight = MileVio.RailHeight
            End Try
            Dim DrawRail As Integer
            Try
                DrawRail = paramL.Value("DrawRail")
            Catch ex As Exception
                DrawRail = MileVio.DrawRail
            End Try
            Dim DrawDitch As Integer
            Try
                DrawDitch = paramL.Value("DrawDitch")
            Catch ex As Exception
                DrawDitch = MileVio.DrawDitch
            End Try
            'Fetch Codes
            Dim tempPointCodeTopInside As String
            ' User codes come first and the built-in code is appended after a comma; if the read
            ' throws, only the built-in code is used.
            Try
                tempPointCodeTopInside = (paramS.Value("PointCodeTopInside") & "," & PointCodeTopInside)
            Catch ex As Exception
                tempPointCodeTopInside = PointCodeTopInside
            End Try
            Dim tempPointCodeTopOutside As String
            Try
                tempPointCodeTopOutside = (paramS.Value("PointCodeTopOutside") & "," & PointCodeTopOutside)
            Catch ex As Exception
                tempPointCodeTopOutside = PointCodeTopOutside
            End Try

            Dim tempLinkCodeTop As String
            Try
                tempLinkCodeTop = (paramS.Value("LinkCodeTop") & "," & LinkCodeTop)
            Catch ex As Exception
                tempLinkCodeTop = LinkCodeTop
            End Try
            Dim tempLinkCodeGround As String
            Try
                tempLinkCodeGround = (paramS.Value("LinkCodeGround") & "," & LinkCodeGround)
            Catch ex As Exception
                tempLinkCodeGround = LinkCodeGround
            End Try
            Dim tempLinkCodeRemaining As String
            Try
                tempLinkCodeRemaining = (paramS.Value("LinkCodeRemaining") & "," & LinkCodeRemaining)
            Catch ex As Exception
                tempLinkCodeRemaining = LinkCodeRemaining
            End Try

            Dim tempShapeCodeSidewalk As String
            Try
                tempShapeCodeSidewalk = (paramS.Value("ShapeCodeSidewalk") & "," & ShapeCodeSidewalk)
            Catch ex As Exception
                tempShapeCodeSidewalk = ShapeCodeSidewalk
            End Try

            Dim tempShapeCodeHandrail As String
            Try
                tempShapeCodeHandrail = (paramS.Value("ShapeCodeHandrail") & "," & ShapeCodeHandrail)
            Catch ex As Exception
                tempShapeCodeHandrail = ShapeCodeHandrail
            End Try

            'Create any local variables.
            Dim FSWKNew As Boolean = False
            ' These four flags record which targets resolved, and together they select one of the
            ' override cases below.
            Dim BSWKNew As Boolean = False
            Dim FSWKEleNew As Boolean = False
            Dim BSWKEleNew As Boolean = False
            Dim FSWKOffset As Double = 0
            Dim BSWKOffset As Double = 0
            Dim FSWKElevation As Double = 0
            Dim BSWKElevation As Double = 0

            Dim GrOff As Double
            Dim GrEle As Double
            ' GrOff is the horizontal run of the whole ditch, where the sidewalk's container point
            ' sits; the flat ditch bottom adds width but no rise. With defaults and Side 0, GrOff
            ' = 4 and GrEle = -0.03 - 0.25 + 0.25 = -0.03.
            If DrawDitch > 0 Then
                GrOff = (GradeSlopeWidth + FrontSlopeWidth + DitchBottomWidth + BackSlopeWidth) * sideNormalizer
                GrEle = GradeSlopeWidth * GradeSlope + FrontSlopeWidth * FrontSlope + BackSlopeWidth * BackSlope
            Else
                GrOff = 0
                GrEle = 0

            End If
            ' These are the default sidewalk values when no target applies: with defaults and Side
            ' 0, the front sits 3 out and 0.06 up, and the sidewalk spans 5 out and rises 0.1.
            Dim ITWOff As Double = InsideWidth * sideNormalizer
            Dim ITWEle As Double = InsideWidth * InsideSlope
            Dim SWOff As Double = SidewalkWidth * sideNormalizer
            Dim SWEle = SidewalkWidth * SidewalkSlope

            Dim param_AlignmentID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Nothing
            Dim targetOffset As Double = 0
            Dim offsetAlignment As Double = 0
            Dim elevationAlignment As Double = 0

            ' In Layout mode no alignment is read, and the parameter-driven values above are drawn
            ' as they are.
            If (corridorState.Mode <> CorridorMode.Layout) Then
                'Get alignment and origin
                Dim param_Origin As PointInMem
                Dim param_Origin2 As PointInMem
                param_Origin = New PointInMem
                param_Origin2 = New PointInMem
                ' GetAlignmentAndOrigin fills in the alignment id and the origin station, offset
                ' and elevation that every target result is measured against.
                Call FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, param_AlignmentID, param_Origin)
                ' The alignment is opened read-only through the working database's transaction
                ' manager.
                Dim pWorkingDb As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                Dim pTransManager As Autodesk.AutoCAD.DatabaseServices.TransactionManager = pWorkingDb.TransactionManager
                Dim param_Alignment As Alignment = pTransManager.GetObject(param_AlignmentID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False)

                'Get pavement offsets and Slopes from the corridor state
                Dim FSWKTarget As WidthOffsetTarget = Nothing
                Dim BSWKTarget As WidthOffsetTarget = Nothing

                Dim FSWKEleTarget As SlopeElevationTarget = Nothing
                Dim BSWKEleTarget As SlopeElevationTarget = Nothing

                'Get front of Sidewalk target if exist
                Try
                    ' Value throws when the target is not set, and the empty Catch below treats
                    ' that as no target; a target that is set but cannot be resolved only records
                    ' a warning and keeps the defaults.
                    FSWKTarget = paramOffsetTarget.Value("FSWKOffsetTarget")

                    If FSWKTarget IsNot Nothing Then

                        If (PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(param_AlignmentID,
                                                                                   param_Origin.Station, FSWKTarget, (sideValue),
                                                                                   targetOffset, offsetAlignment, elevationAlignment) = True) Then

                            ' Makes the target offset relative to the container top point: with a
                            ' target at 20, an origin offset of 10 and GrOff 4, FSWKOffset is 6.
                            FSWKOffset = targetOffset - (param_Origin.Offset() + GrOff)
                            FSWKNew = True
                        Else
                            FDOTSAUtilities.RecordWarning(corridorState, CorridorError.TargetNotFound, "Target object not found (FSWKOffsetTarget).", "PELTELIN Sidewalk Subassembly")
                        End If

                    End If

                Catch ex As Exception
                End Try

                'Get front of Sidewalk slope target if exist
                Try
                    ' Elevation targets are read independently of the offset targets, but only the
                    ' flag combinations below make use of them.
                    FSWKEleTarget = paramElevTarget.Value("FSWKProfileTarget")
                    If FSWKEleTarget IsNot Nothing Then
                        Try
                            ' The elevation is taken relative to the origin elevation. If the
                            ' profile cannot be evaluated, an error is recorded and Return leaves
                            ' DrawImplement before any point is added; Return is not an exception,
                            ' so the outer Catch does not stop it.
                            FSWKElevation = FSWKEleTarget.GetElevation(param_AlignmentID, param_Origin.Station, sideValue) - param_Origin.Elevation()
                            FSWKEleNew = True
                        Catch ex As Exception
                            FDOTSAUtilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Unable to Compute Elevation Target (FSWKProfileTarget).", "PELTELIN Sidewalk Subassembly")
                            Return
                        End Try

                    End If
                Catch ex As Exception
                End Try

                'Get back of Sidewalk target if exist
                Try
                    BSWKTarget = paramOffsetTarget.Value("BSWKOffsetTarget")

                    If BSWKTarget IsNot Nothing Then

                        If (PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(param_AlignmentID,
                                                                                   param_Origin.Station, BSWKTarget, (sideValue),
                                                                                   targetOffset, offsetAlignment, elevationAlignment) = True) Then

                            ' Uses the same conversion as the front offset; targetOffset is shared
                            ' with the front lookup but is only read after this call succeeds.
                            BSWKOffset = targetOffset - (param_Origin.Offset() + GrOff)
                            BSWKNew = True
                        Else
                            FDOTSAUtilities.RecordWarning(corridorState, CorridorError.TargetNotFound, "Target object not found (BSWKOffsetTarget).", "PELTELIN Sidewalk Subassembly")
                        End If

                    End If

                Catch ex As Exception
                End Try

                'Get back of Sidewalk slope target if exist
                Try
                    BSWKEleTarget = paramElevTarget.Value("BSWKProfileTarget")
                    If BSWKEleTarget IsNot Nothing Then
                        Try
                            ' Uses the same relative elevation and the same early exit as the
                            ' front profile target.
                            BSWKElevation = BSWKEleTarget.GetElevation(param_AlignmentID, param_Origin.Station, sideValue) - param_Origin.Elevation()
                            BSWKEleNew = True
                        Catch ex As Exception
                            FDOTSAUtilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Unable to Compute Elevation Target (BSWKProfileTarget).", "PELTELIN Sidewalk Subassembly")
                            Return
                        End Try

                    End If
                Catch ex As Exception
                End Try


                'final check and fix for target solutions
                If FSWKNew And FSWKEleNew And BSWKNew And BSWKEleNew Then
                    'All 4 targets
                    ITWOff = FSWKOffset
                    ' Eight flag combinations are handled, and any other one, such as an elevation
                    ' target without its offset target, keeps the parameter values. In this first
                    ' case, both ends come from targets, so the sidewalk run and rise are the
                    ' differences between them.
                    ITWEle = FSWKElevation
                    SWOff = BSWKOffset - FSWKOffset
                    SWEle = BSWKElevation - FSWKElevation
                    ' The targeted slope replaces SidewalkSlope, so the rail notch and handrail
                    ' base follow the targeted top. It is rise over the absolute run, as
                    ' SidewalkSlope is on either side. Equal offsets divide by zero, which gives
                    ' Infinity or NaN, not an exception.
                    SidewalkSlope = SWEle / Math.Abs(SWOff)

                ElseIf FSWKNew And FSWKEleNew And BSWKNew And Not BSWKEleNew Then
                    'FSlope BOff BSlope
                    ITWOff = FSWKOffset
                    ' The front comes from its targets and the back offset sets the run, while the
                    ' rise follows SidewalkSlope over the absolute run: with FSWKOffset 6 and
                    ' BSWKOffset 11, SWOff = 5 and SWEle = 0.1.
                    ITWEle = FSWKElevation
                    SWOff = BSWKOffset - FSWKOffset
                    SWEle = SidewalkSlope * Math.Abs(BSWKOffset - FSWKOffset)

                ElseIf FSWKNew And Not FSWKEleNew And BSWKNew And BSWKEleNew Then
                    'BOffBWidth BSlope
                    ITWOff = FSWKOffset
                    ' The front elevation is worked back down the slope from the back target: with
                    ' BSWKElevation 1.0, a run of 5 and slope 0.02, ITWEle = 0.9, and SWEle
                    ' reduces to 0.1.
                    ITWEle = BSWKElevation - SidewalkSlope * Math.Abs(BSWKOffset - FSWKOffset)
                    SWOff = BSWKOffset - FSWKOffset
                    SWEle = BSWKElevation - (BSWKElevation - SidewalkSlope * Math.Abs(BSWKOffset - FSWKOffset))

                ElseIf FSWKNew And FSWKEleNew And Not BSWKNew And Not BSWKEleNew Then
                    'FSlope BOff
                    ITWOff = FSWKOffset
                    ' Only the front is targeted, so the back is placed the parameter width away
                    ' and risen at SidewalkSlope.
                    ITWEle = FSWKElevation
                    SWOff = SidewalkWidth * sideNormalizer
                    SWEle = SidewalkSlope * Math.Abs(SidewalkWidth)

                ElseIf FSWKNew And Not FSWKEleNew And BSWKNew And Not BSWKEleNew Then
                    'FSlope BOffBWidth
                    ITWOff = FSWKOffset
                    ' With no elevation targets, the front elevation follows InsideSlope over the
                    ' targeted offset (FSWKOffset 6 gives 0.12), and the rise follows
                    ' SidewalkSlope over the targeted run.
                    ITWEle = InsideSlope * Math.Abs(FSWKOffset)
                    SWOff = BSWKOffset - FSWKOffset
                    SWEle = SidewalkSlope * Math.Abs(BSWKOffset - FSWKOffset)

                ElseIf Not FSWKNew And Not FSWKEleNew And BSWKNew And BSWKEleNew Then
                    'EndFSlope BOffBWidth
                    'Removed because FSlope/FWidth is not see afterwards
                    ITWOff = BSWKOffset - sideNormalizer * SidewalkWidth
                    ' The front is placed one SidewalkWidth back from the back target in the
                    ' side's direction, and its elevation is the back elevation less SidewalkSlope
                    ' times SidewalkWidth; SWOff and SWEle then reduce to that width and that
                    ' drop.
                    ITWEle = BSWKElevation - SidewalkSlope * SidewalkWidth
                    SWOff = BSWKOffset - (BSWKOffset - sideNormalizer * SidewalkWidth)
                    SWEle = BSWKElevation - (BSWKElevation - SidewalkSlope * SidewalkWidth)

                ElseIf FSWKNew And Not FSWKEleNew And Not BSWKNew And Not BSWKEleNew Then
                    'BOffBWidth
                    ITWOff = FSWKOffset
                    ' With only the front offset, the front elevation comes from InsideSlope as
                    ' above, and the default sidewalk width and rise are used.
                    ITWEle = InsideSlope * Math.Abs(FSWKOffset)
                    SWOff = SidewalkWidth * sideNormalizer
                    SWEle = SidewalkSlope * Math.Abs(SidewalkWidth)

                ElseIf Not FSWKNew And Not FSWKEleNew And BSWKNew And Not BSWKEleNew Then
                    'EndFSlope BOffBWidth
                    'Removed because FSlope/FWidth is not see afterwards
                    ITWOff = BSWKOffset - SidewalkWidth * sideNormalizer
                    ' With only the back offset, the front is one SidewalkWidth inward of the back
                    ' target and its elevation follows InsideSlope over that derived offset:
                    ' BSWKOffset 11 with defaults gives ITWOff 6 and ITWEle 0.12.
                    ITWEle = InsideSlope * Math.Abs(BSWKOffset - SidewalkWidth * sideNormalizer)
                    SWOff = BSWKOffset - (BSWKOffset - sideNormalizer * SidewalkWidth)
                    SWEle = SidewalkSlope * Math.Abs(SidewalkWidth)
                End If
            End If

            ' The ditch runs outward from the origin; with defaults and Side 0, its points are
            ' (0,0), (1,-0.03), (2,-0.28), (3,-0.28) and (4,-0.03).
            If DrawDitch > 0 Then

                'Ditch Points and Links
                '----------------------

                'Ditch Points
                Dim ditchPoints(5) As Autodesk.Civil.DatabaseServices.Point
                Dim ditchLinks(4) As Autodesk.Civil.DatabaseServices.Link
                ditchPoints(0) = Points.Add(0.0, 0.0, PointCodeEmpty)
                ' Each ditch point steps from the previous one by width times sideNormalizer
                ' across and by width times slope up, and all ditch links carry the ground codes.
                ditchPoints(1) = Points.Add(ditchPoints(0).Offset + GradeSlopeWidth * sideNormalizer, ditchPoints(0).Elevation + GradeSlopeWidth * GradeSlope, PointCodeEmpty)
                ditchPoints(2) = Points.Add(ditchPoints(1).Offset + FrontSlopeWidth * sideNormalizer, ditchPoints(1).Elevation + FrontSlopeWidth * FrontSlope, PointCodeEmpty)
                ditchPoints(3) = Points.Add(ditchPoints(2).Offset + DitchBottomWidth * sideNormalizer, ditchPoints(2).Elevation, PointCodeEmpty)
                ditchPoints(4) = Points.Add(ditchPoints(3).Offset + BackSlopeWidth * sideNormalizer, ditchPoints(3).Elevation + BackSlopeWidth * BackSlope, PointCodeEmpty)

                'Ditch Links
                ditchLinks(0) = Links.Add(ditchPoints(0), ditchPoints(1), FormatCodes(tempLinkCodeGround, ","))
                ditchLinks(1) = Links.Add(ditchPoints(1), ditchPoints(2), FormatCodes(tempLinkCodeGround, ","))
                ditchLinks(2) = Links.Add(ditchPoints(2), ditchPoints(3), FormatCodes(tempLinkCodeGround, ","))
                ditchLinks(3) = Links.Add(ditchPoints(3), ditchPoints(4), FormatCodes(tempLinkCodeGround, ","))

                ' A separate point is added at the ditch end so the sidewalk always starts from
                ' containerTopPoint(0), which sits at the origin when no ditch is drawn.
                containerTopPoint(0) = Points.Add(ditchPoints(4).Offset, ditchPoints(4).Elevation, PointCodeEmpty)
            Else
                containerTopPoint(0) = Points.Add(0.0, 0.0, PointCodeEmpty)
            End If

            'Left Ditch and Grade Points and Links
            '--------------------------------------
            Dim LeftPoints(5) As Autodesk.Civil.DatabaseServices.Point

            'Left Ditch and Grade Points and Links
            LeftPoints(0) = Points.Add(containerTopPoint(0).Offset, containerTopPoint(0).Elevation, PointCodeEmpty)
            ' Point 1 is the sidewalk's top front and point 2 its top back, and point 3 ends the
            ' outside strip. The front top's offset is stepped from the container point, but its
            ' elevation is ITWEle itself, measured from the origin elevation rather than from the
            ' container point.
            LeftPoints(1) = Points.Add(containerTopPoint(0).Offset + ITWOff, ITWEle, FormatCodes(tempPointCodeTopInside, ","))
            LeftPoints(2) = Points.Add(LeftPoints(1).Offset + SWOff, (LeftPoints(1).Elevation + SWEle), FormatCodes(tempPointCodeTopOutside, ","))
            LeftPoints(3) = Points.Add(LeftPoints(2).Offset + OutsideWidth * sideNormalizer, LeftPoints(2).Elevation + (OutsideWidth * OutsideSlope), PointCodeEmpty)
            ' Points 4 and 5 sit SidewalkDepth straight below the top front and back; with
            ' defaults, no ditch and Side 0, points 1 to 5 are (3,0.06), (8,0.16), (10,0.2),
            ' (3,-0.27) and (8,-0.17).
            LeftPoints(4) = Points.Add(LeftPoints(1).Offset, LeftPoints(1).Elevation - SidewalkDepth, PointCodeEmpty)
            LeftPoints(5) = Points.Add(LeftPoints(2).Offset, LeftPoints(2).Elevation - SidewalkDepth, PointCodeEmpty)

            If DrawRail > 0 Then
                Dim LeftLinks(7) As Autodesk.Civil.DatabaseServices.Link
                Dim LeftShapesRail(5) As Autodesk.Civil.DatabaseServices.Link
                Dim LeftShapeRail As Autodesk.Civil.DatabaseServices.Shape
                Dim LeftPointsRail(3) As Autodesk.Civil.DatabaseServices.Point

                ' The notch deepens the back edge to 1.0 below the top; with the default depth,
                ' LNBOff = 1.0 - 0.33 + 0.75 = 1.42, which sets how far inward the slab bottom
                ' runs before it drops.
                Dim ABLPOff As Double = 0.75  'Additional Notch Lengths

                Dim LNBOff As Double = 1.0 - SidewalkDepth + ABLPOff 'Concrete Notch Lengths

                ' LeftPoints(5) is reused rather than added again, and no link in this branch
                ' touches it.
                LeftPointsRail(0) = LeftPoints(5)
                LeftPointsRail(1) = Points.Add(LeftPoints(2).Offset, LeftPoints(2).Elevation - 1.0, FormatCodes(PointCodeBackOfBottom, ","))

                ' Both notch points step back toward the front and drop by SidewalkSlope over that
                ' run, staying parallel to the top. With the defaults above, they are (8,-0.84)
                ' for the rail bottom, (7.25,-0.855) and (6.58,-0.1984).
                LeftPointsRail(2) = Points.Add(LeftPointsRail(1).Offset - (ABLPOff * sideNormalizer), LeftPointsRail(1).Elevation - SidewalkSlope * ABLPOff, PointCodeEmpty)
                LeftPointsRail(3) = Points.Add(LeftPointsRail(0).Offset - (LNBOff * sideNormalizer), LeftPointsRail(0).Elevation - SidewalkSlope * LNBOff, PointCodeEmpty)

                ' The outer links carry the ground codes and the top link the top and sidewalk
                ' codes, while the front, back and inner bottom links carry the remaining codes.
                LeftLinks(0) = Links.Add(LeftPoints(0), LeftPoints(1), FormatCodes(tempLinkCodeGround, ","))
                LeftLinks(1) = Links.Add(LeftPoints(1), LeftPoints(2), FormatCodes(tempLinkCodeTop, ","))
                LeftLinks(2) = Links.Add(LeftPoints(2), LeftPoints(3), FormatCodes(tempLinkCodeGround, ","))
                LeftLinks(3) = Links.Add(LeftPoints(1), LeftPoints(4), FormatCodes(tempLinkCodeRemaining, ","))
                LeftLinks(4) = Links.Add(LeftPoints(2), LeftPointsRail(1), FormatCodes(tempLinkCodeRemaining, ","))
                LeftLinks(5) = Links.Add(LeftPoints(4), LeftPointsRail(3), FormatCodes(tempLinkCodeRemaining, ","))

                ' The two notch bottom links use the plain datum code, with no user codes.
                LeftLinks(6) = Links.Add(LeftPointsRail(3), LeftPointsRail(2), FormatCodes(LinkCodeDatum, ","))
                LeftLinks(7) = Links.Add(LeftPointsRail(2), LeftPointsRail(1), FormatCodes(LinkCodeDatum, ","))

                'Left Rail Shape 
                LeftShapesRail(0) = LeftLinks(1)
                ' The shape takes its links in the order they chain around the slab, from the top
                ' front to the back, down the back, along the notch and bottom, and up the front
                ' to where it started.
                LeftShapesRail(1) = LeftLinks(4)
                LeftShapesRail(2) = LeftLinks(7)
                LeftShapesRail(3) = LeftLinks(6)
                LeftShapesRail(4) = LeftLinks(5)
                LeftShapesRail(5) = LeftLinks(3)

                ' The notched slab carries the sidewalk shape code.
                LeftShapeRail = Shapes.Add(LeftShapesRail, FormatCodes(tempShapeCodeSidewalk, ","))

                Dim LeftPointsHandrail(4) As Autodesk.Civil.DatabaseServices.Point
                Dim LeftLinksHandrail(3) As Autodesk.Civil.DatabaseServices.Link

                Dim LeftShapeHandrail As Autodesk.Civil.DatabaseServices.Shape

                ' The post base sits PostWidth inward of the back top edge, and the post rises
                ' RailHeight and is HandrailWidth wide.
                Dim PostWidth As Double = 0.375
                Dim PostDepth As Double = RailHeight
                Dim HandrailWidth As Double = 0.19791666666666666

                'Handrail Points
                LeftPointsHandrail(0) = Points.Add(LeftPoints(2).Offset - PostWidth * sideNormalizer, LeftPoints(2).Elevation - PostWidth * SidewalkSlope, FormatCodes(PointCodeRail, ","))
                ' Points 1 and 2 straddle the rail point by half of HandrailWidth along the
                ' sidewalk slope, so the base follows the top, and points 3 and 4 rise RailHeight
                ' from point 2 at one shared elevation, so the top is level. With the defaults
                ' above, the rail point is (7.625, 0.1525).
                LeftPointsHandrail(1) = Points.Add(LeftPointsHandrail(0).Offset + (HandrailWidth / 2 * sideNormalizer), LeftPointsHandrail(0).Elevation + (HandrailWidth / 2) * SidewalkSlope, PointCodeEmpty)
                LeftPointsHandrail(2) = Points.Add(LeftPointsHandrail(0).Offset - (HandrailWidth / 2 * sideNormalizer), LeftPointsHandrail(0).Elevation - (HandrailWidth / 2) * SidewalkSlope, PointCodeEmpty)
                LeftPointsHandrail(3) = Points.Add(LeftPointsHandrail(2).Offset, LeftPointsHandrail(2).Elevation + PostDepth, PointCodeEmpty)
                LeftPointsHandrail(4) = Points.Add(LeftPointsHandrail(1).Offset, LeftPointsHandrail(3).Elevation, PointCodeEmpty)

                'Handrail Links
                LeftLinksHandrail(0) = Links.Add(LeftPointsHandrail(1), LeftPointsHandrail(2), LinkCodeEmpty)
                ' The links run 1-2-3-4-1, closing the post outline for the handrail shape, and
                ' carry no link code.
                LeftLinksHandrail(1) = Links.Add(LeftPointsHandrail(2), LeftPointsHandrail(3), LinkCodeEmpty)
                LeftLinksHandrail(2) = Links.Add(LeftPointsHandrail(3), LeftPointsHandrail(4), LinkCodeEmpty)
                LeftLinksHandrail(3) = Links.Add(LeftPointsHandrail(4), LeftPointsHandrail(1), LinkCodeEmpty)

                'Handrail Shape
                LeftShapeHandrail = Shapes.Add(LeftLinksHandrail, FormatCodes(tempShapeCodeHandrail, ","))

            Else
                ' Without the rail, the slab is a four-sided outline built from LeftPoints(5)
                ' instead of the notch points.
                Dim LeftShapeLinks(5) As Autodesk.Civil.DatabaseServices.Link
                Dim LeftShapeLinksTW(3) As Autodesk.Civil.DatabaseServices.Link

                'Left Shapes without notch
                LeftShapeLinks(0) = Links.Add(LeftPoints(0), LeftPoints(1), FormatCodes(tempLinkCodeGround, ","))
                LeftShapeLinks(1) = Links.Add(LeftPoints(1), LeftPoints(2), FormatCodes(tempLinkCodeTop, ","))
                LeftShapeLinks(2) = Links.Add(LeftPoints(2), LeftPoints(3), FormatCodes(tempLinkCodeGround, ","))
                LeftShapeLinks(3) = Links.Add(LeftPoints(1), LeftPoints(4), FormatCodes(tempLinkCodeRemaining, ","))
                LeftShapeLinks(4) = Links.Add(LeftPoints(2), LeftPoints(5), FormatCodes(tempLinkCodeRemaining, ","))
                LeftShapeLinks(5) = Links.Add(LeftPoints(4), LeftPoints(5), FormatCodes(tempLinkCodeRemaining, ","))

                ' The links are listed in chain order: top, back side, bottom, front side.
                LeftShapeLinksTW(0) = LeftShapeLinks(1)
                LeftShapeLinksTW(1) = LeftShapeLinks(4)
                LeftShapeLinksTW(2) = LeftShapeLinks(5)
                LeftShapeLinksTW(3) = LeftShapeLinks(3)

                ' The plain slab also uses the sidewalk shape code, and no handrail shape is
                ' added.
                Dim LeftShape As Autodesk.Civil.DatabaseServices.Shape = Shapes.Add(LeftShapeLinksTW, FormatCodes(tempShapeCodeSidewalk, ","))

            End If

        End With

    End Sub

End Class
