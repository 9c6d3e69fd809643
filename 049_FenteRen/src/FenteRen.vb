' Builds a corridor cross-section that mills existing pavement on one side of the insertion point
' and rebuilds it with optional overbuild, overlay and friction course layers. The three parameter
' methods register the names that DrawImplement later reads. DrawImplement either draws a fixed
' schematic in layout mode or, with a target surface, samples the surface, compares its cross
' slope with the desired or superelevation slope, chooses a mill bottom and passes the four mill
' corners to BuildShapes. BuildShapes intersects that bottom with the sampled surface profile,
' adds the layer shapes, and returns depths, thicknesses, areas and warnings through ByRef
' arguments. Each station and side that passes the depth checks stores one comma-separated row in
' the corridor's global string parameters, and global long parameters count instances per side so
' that the CSV is written through PrepareLogOutput and WriteLogFile when the last instance on the
' last side finishes at the region's end station.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Geometry
Imports PELTELINSubAssemblyUtilities
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Shape = Autodesk.Civil.DatabaseServices.Shape

''' <summary>
''' Overrides the SATemplate hooks that register parameters and draw the section. Per-station
''' results live in the CorridorState collections and in locals; the instance fields below only hold
''' code defaults, and nothing in this class reassigns them.
''' </summary>
Public Class FenteRen
    Inherits SATemplate

    'Set Default Values For Adjustable Parameters Of Subassembly
    Private Const SideDefault As Integer = 0
    ''' <summary>
    ''' These defaults are used in two places: GetInputParametersImplement registers them as
    ''' parameter values, and DrawImplement falls back to them whenever reading a parameter throws.
    ''' Lengths and thicknesses are in drawing units and slopes are rise over run, so -0.02 drops
    ''' 0.24 across the 12.0 default width.
    ''' </summary>
    Private Const PavementStructureWidthDefault As Double = 12.0
    Private Const InsideSampleOffsetDefault As Double = 0.0 'Default value zero to model old behaviour
    Private Const OutsideSampleOffsetDefault As Double = 0.0 'Default value zero to model old behaviour
    Private Const DesiredSlopeDefault As Double = -0.02
    ''' <summary>
    ''' Each tolerance is added to or subtracted from the target slope to form the accepted band.
    ''' With a target of -0.02 and 0.05 on each side, any sampled slope strictly between -0.07 and
    ''' 0.03 counts as already in tolerance.
    ''' </summary>
    Private Const UpperSlopeToleranceDefault As Double = 0.05 '5% tolerance
    Private Const LowerSlopeToleranceDefault As Double = 0.05 '5% tolerance
    Private Const SuperelevationTypeDefault As Integer = 12
    ''' <summary>
    ''' Mill depth is measured down from the existing surface. MinMillDepth and MaxMillDepth bound
    ''' it, and DrawImplement records an error when the requested depth lies outside them after
    ''' rounding to four decimals.
    ''' </summary>
    Private Const MillDepthDefault As Double = 0.33
    Private Const MinMillDepthDefault As Double = 0.0
    Private Const MaxMillDepthDefault As Double = 0.67
    ''' <summary>
    ''' BuildShapes checks the overbuild limits against the built inside and outside thicknesses,
    ''' rounded to three decimals. Any breach appends a message, and the section is then replaced by
    ''' an error link.
    ''' </summary>
    Private Const MinOverbuildThicknessDefault As Double = 0.04
    Private Const MaxOverbuildThicknessDefault As Double = 1.0
    Private Const OverlayThicknessDefault As Double = 0.33
    Private Const MinOverlayThicknessDefault As Double = 0.02
    Private Const FrictionCourseThicknessDefault As Double = 0.0
    ''' <summary>
    ''' DrawImplement compares this flag with 1 in two places and with 0 in another. BuildShapes
    ''' receives it converted to Boolean, so there any nonzero value counts as True.
    ''' </summary>
    Private Const HoldOverlayAtAnchorPointElevationDefault As Integer = 1
    ''' <summary>
    ''' FlipSuperFromTarget, LayoutModeSurfaceSlope and LayoutModeDeltaElevationToSurface are read
    ''' in DrawImplement inside Try blocks with these fallbacks, but they are not registered among
    ''' the input parameters.
    ''' </summary>
    Private Const FlipSuperFromTargetDefault As Integer = 0
    Private Const LayoutModeSurfaceSlopeDefault As Double = -0.02
    Private Const LayoutModeDeltaElevationToSurfaceDefault As Double = 0.0
    Private Const GeometryLogFilenameDefault As String = ".\@corr\@sa_" + "GeometryLog.csv"
    ''' <summary>
    ''' Any value other than 0 makes DrawImplement pass True, and WriteLogFile then opens a .csv log
    ''' with the shell's default program after writing it.
    ''' </summary>
    Private Const ShowLogFileDefault As Long = 1

    ''' <summary>
    ''' Base codes come from CodesSpecific. DrawImplement puts each link or shape code first and
    ''' appends the user's string parameter after a comma, so user codes add to the base code rather
    ''' than replace it.
    ''' </summary>
    Private MillPointCodeDefault As String = CodesSpecific.Codes.Mill.Code 'Set MillPointCode
    Private MillLinkCodeDefault As String = CodesSpecific.Codes.Mill.Code 'Set MillLinkCode
    Private MillShapeCodeDefault As String = CodesSpecific.Codes.Mill.Code 'Set MillShapeCode
    Private OverlayPointCodeDefault As String = CodesSpecific.Codes.Overlay.Code 'Set OverlayPointCode
    Private OverlayLinkCodeDefault As String = CodesSpecific.Codes.Overlay.Code 'Set OverlayLinkCode
    Private OverlayShapeCodeDefault As String = CodesSpecific.Codes.Overlay.Code 'Set OverlayShapeCode
    Private FrictionCoursePointCodeDefault As String = CodesSpecific.Codes.FrictionCourse.Code 'Set FrictionCoursePointCode
    Private FrictionCourseLinkCodeDefault As String = CodesSpecific.Codes.FrictionCourse.Code 'Set FrictionCourseLinkCode
    Private FrictionCourseShapeCodeDefault As String = CodesSpecific.Codes.FrictionCourse.Code 'Set FrictionCourseShapeCode
    Private OverbuildPointCodeDefault As String = CodesSpecific.Codes.Overbuild.Code 'Set OverbuildPointCode
    Private OverbuildLinkCodeDefault As String = CodesSpecific.Codes.Overbuild.Code 'Set OverbuildLinkCode
    Private OverbuildShapeCodeDefault As String = CodesSpecific.Codes.Overbuild.Code 'Set OverbuildShapeCode

    ''' <summary>
    ''' Registers one surface target and three offset targets. DrawImplement records an error only
    ''' when TargetSurface cannot be read; a missing offset target leaves the sample offsets or the
    ''' width from the numeric parameters in effect.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)

        'Set a reference for the long parameters collection in corridor state
        With corridorState.ParamsLong
            Dim pLong As ParamLong
            'Displayed naming attributes for the targets
            pLong = .Add("TargetSurface", ParamLogicalNameType.Surface)
            pLong.DisplayName = "Target Surface"
            pLong = .Add("InsideWidthTarget", ParamLogicalNameType.OffsetTarget)
            pLong.DisplayName = "Inside Sample Target"
            pLong = .Add("OutsideWidthTarget", ParamLogicalNameType.OffsetTarget)
            pLong.DisplayName = "Outside Sample Target"
            pLong = .Add("MillWidthTarget", ParamLogicalNameType.OffsetTarget)
            pLong.DisplayName = "Milling Width Target"
        End With
    End Sub
    ''' <summary>
    ''' Registers the user parameters with their defaults. Each name must match the string
    ''' DrawImplement passes to Value, because every read there sits in a Try/Catch: a mismatch
    ''' silently falls back to the constant instead of failing.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        'Get a reference for the collections of defined double, integer and string parameters in corridor state
        Dim paramDoubles As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramLongs As ParamLongCollection = corridorState.ParamsLong
        Dim paramStrings As ParamStringCollection = corridorState.ParamsString

        paramLongs.Add("Side", SideDefault)
        paramDoubles.Add("PavementStructureWidth", PavementStructureWidthDefault)
        paramDoubles.Add("InsideSampleOffset", InsideSampleOffsetDefault) 'If zero model old behaviour
        paramDoubles.Add("OutsideSampleOffset", OutsideSampleOffsetDefault) 'If zero model old behaviour
        paramDoubles.Add("DesiredSlope", DesiredSlopeDefault)
        paramDoubles.Add("UpperSlopeTolerance", UpperSlopeToleranceDefault)
        paramDoubles.Add("LowerSlopeTolerance", LowerSlopeToleranceDefault)
        paramLongs.Add("SuperelevationType", SuperelevationTypeDefault)
        paramDoubles.Add("MillDepth", MillDepthDefault)
        paramDoubles.Add("MinMillDepth", MinMillDepthDefault)
        paramDoubles.Add("MaxMillDepth", MaxMillDepthDefault)
        paramDoubles.Add("MinOverbuildThickness", MinOverbuildThicknessDefault)
        paramDoubles.Add("MaxOverbuildThickness", MaxOverbuildThicknessDefault)
        paramDoubles.Add("OverlayThickness", OverlayThicknessDefault)
        paramDoubles.Add("MinOverlayThickness", MinOverlayThicknessDefault)
        paramDoubles.Add("FrictionCourseThickness", FrictionCourseThicknessDefault)
        paramLongs.Add("HoldOverlayAtAnchorPointElevation", 0)
        paramStrings.Add("GeometryLogFilename", GeometryLogFilenameDefault)
        paramLongs.Add("ShowLogFile", ShowLogFileDefault)
        ' Only link and shape codes are user parameters. The point codes that are used come
        ' straight from the Default fields.
        paramStrings.Add("MillLinkCode", MillLinkCodeDefault)
        paramStrings.Add("MillShapeCode", MillShapeCodeDefault)
        paramStrings.Add("OverlayLinkCode", OverlayLinkCodeDefault)
        paramStrings.Add("OverlayShapeCode", OverlayShapeCodeDefault)
        paramStrings.Add("FrictionCourseLinkCode", FrictionCourseLinkCodeDefault)
        paramStrings.Add("FrictionCourseShapeCode", FrictionCourseShapeCodeDefault)
        paramStrings.Add("OverbuildLinkCode", OverbuildLinkCodeDefault)
        paramStrings.Add("OverbuildShapeCode", OverbuildShapeCodeDefault)
    End Sub
    ''' <summary>
    ''' Marks DesiredSlope as an output, so the value DrawImplement writes back at each station is
    ''' exposed as an output value. That value is the sampled edge-to-edge surface slope, or the
    ''' layout slope in layout mode.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)

        With corridorState.ParamsDouble
            Dim pDouble As IParam
            pDouble = .Add("DesiredSlope", DesiredSlopeDefault)
            pDouble.DisplayName = "DesiredSlope"
            If pDouble IsNot Nothing Then pDouble.Access = ParamAccessType.Output
        End With
    End Sub
    ''' <summary>
    ''' Called with the corridor state for the station being built. It reads every parameter with a
    ''' fallback and updates the global side counters that decide who writes the log. It then either
    ''' draws the layout schematic or computes the mill bottom from the target surface and calls
    ''' BuildShapes. Points are added relative to the insertion point: offsets become outward on
    ''' either side once multiplied by flipSlope, and elevations are measured from the alignment
    ''' origin's elevation.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        ' Accumulators and reporting values that BuildShapes fills through ByRef arguments and
        ' that end up in the log row. They stay 0.0 when no solution is built.
        Dim vInside2DArea As Double = 0.0
        Dim vOverlay2DArea As Double = 0.0
        Dim vFrictionCourse2DArea As Double = 0.0
        Dim vOverbuild2DArea As Double = 0.0
        Dim vSuperElevation As Double = 0.0
        Dim vSurfaceSlope As Double = 0.0
        Dim vActualSuperElevation As Double = 0.0
        Dim vInsideMillPositiveDepth As Double = 0.0
        Dim vOutsideMillPositiveDepth As Double = 0.0
        Dim vDeltaThickness As Double = 0.0
        Dim vInsideOverbuildThickness As Double = 0.0
        Dim vOutsideOverbuildThickness As Double = 0.0
        Dim vDesignOverlayThickness As Double = 0.0
        Dim vCumulativeOverlayThickness As Double = 0.0
        ' BuildShapes sets these as absolute high points at the inside and outside edges. The
        ' inside and outside elevations appear in the log row.
        Dim HighInsidePointOffset As Double = 0.0
        Dim HighInsidePointElevation As Double = 0.0
        Dim HighOutsidePointOffset As Double = 0.0
        Dim HighOutsidePointElevation As Double = 0.0

        'Local variables for function arguments
        Dim Side As String = "" 'Left or Right, which side
        ' Collects warnings. BuildShapes appends to it through ByRef, the no-solution branch
        ' assigns it, and it becomes the last column of the log row.
        Dim commentString As String = ""
        ' Passed to BuildShapes as OverbuildCondition. Only the fixed-mill branch and scenario 4
        ' set it to True, which makes BuildShapes add an overbuild wedge on the mill bottom.
        Dim vFinalizeRow As Boolean = False

        'Extract parameters
        Dim logicalParams As ParamSurfaceCollection = corridorState.ParamsSurface
        Dim logicalParamsOffsetTargets As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        ' Points, links and shapes added through these three collections make up this
        ' subassembly's section at the current station.
        Dim corridorPoints As PointCollection = corridorState.Points
        Dim corridorLinks As LinkCollection = corridorState.Links
        Dim corridorShapes As ShapeCollection = corridorState.Shapes
        Dim paramLongs As ParamLongCollection = corridorState.ParamsLong
        Dim paramDoubles As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramStrings As ParamStringCollection = corridorState.ParamsString
        Dim paramGlobalStrings As ParamStringCollection = corridorState.ParamsStringGlobal
        Dim paramGlobalLongs As ParamLongCollection = corridorState.ParamsLongGlobal
        Dim paramGlobalDoubles As ParamDoubleCollection = corridorState.ParamsDoubleGlobal
        ' Both names refer to the same ParamsLongGlobal collection as paramGlobalLongs. The
        ' separate variables only group the right-side and left-side keys, so every key name must
        ' stay distinct.
        Dim paramGlobalLongsMaxRight As ParamLongCollection = corridorState.ParamsLongGlobal
        Dim paramGlobalLongsMaxLeft As ParamLongCollection = corridorState.ParamsLongGlobal

        'Get Input Parameters
        Dim vPavementStructureWidth As Double
        ' Every read below follows the same pattern: a failed Value lookup falls back to the code
        ' default, so a missing or misnamed parameter never stops the section.
        Try
            vPavementStructureWidth = paramDoubles.Value("PavementStructureWidth")
        Catch
            vPavementStructureWidth = PavementStructureWidthDefault
        End Try
        ' With the default 0.0 the inside sample sits at the insertion point itself.
        Dim vInsideSampleOffset As Double
        Try
            vInsideSampleOffset = paramDoubles.Value("InsideSampleOffset")
        Catch
            vInsideSampleOffset = 0.0
        End Try
        Dim vOutsideSampleOffset As Double
        Try
            vOutsideSampleOffset = paramDoubles.Value("OutsideSampleOffset")
        Catch
            vOutsideSampleOffset = 0.0
        End Try
        ' Turns the outside sample setback into an offset from the insertion point. Width 12.0
        ' with OutsideSampleOffset 1.0 samples at 11.0, and the default 0.0 samples at the outer
        ' edge. When no target changes these values, the log row subtracts it from the width again
        ' to show the entered setback.
        vOutsideSampleOffset = vPavementStructureWidth - vOutsideSampleOffset
        Dim vDesiredSlope As Double
        Try
            vDesiredSlope = paramDoubles.Value("DesiredSlope")
        Catch
            vDesiredSlope = DesiredSlopeDefault
        End Try
        Dim vUpperSlopeTolerance As Double
        Try
            vUpperSlopeTolerance = paramDoubles.Value("UpperSlopeTolerance")
        Catch
            vUpperSlopeTolerance = UpperSlopeToleranceDefault
        End Try
        Dim vLowerSlopeTolerance As Double
        Try
            vLowerSlopeTolerance = paramDoubles.Value("LowerSlopeTolerance")
        Catch
            vLowerSlopeTolerance = LowerSlopeToleranceDefault
        End Try
        Dim vMillDepth As Double
        Try
            vMillDepth = paramDoubles.Value("MillDepth")
        Catch
            vMillDepth = MillDepthDefault
        End Try
        Dim vMinMillDepth As Double
        Try
            vMinMillDepth = paramDoubles.Value("MinMillDepth")
        Catch
            vMinMillDepth = MinMillDepthDefault
        End Try
        If vMinMillDepth = 0.0 Then vMinMillDepth = 0.001 'Must have suitable minimum Mill, even if only 1 mm for normalization in calculations
        Dim vMaxMillDepth As Double
        Try
            vMaxMillDepth = paramDoubles.Value("MaxMillDepth")
        Catch
            vMaxMillDepth = MaxMillDepthDefault
        End Try
        Dim vMinOverbuildThickness As Double
        Try
            vMinOverbuildThickness = paramDoubles.Value("MinOverbuildThickness")
        Catch
            vMinOverbuildThickness = MinOverbuildThicknessDefault
        End Try
        Dim vMaxOverbuildThickness As Double
        Try
            vMaxOverbuildThickness = paramDoubles.Value("MaxOverbuildThickness")
        Catch
            vMaxOverbuildThickness = MaxOverbuildThicknessDefault
        End Try
        Dim vOverlayThickness As Double
        Try
            vOverlayThickness = paramDoubles.Value("OverlayThickness")
        Catch
            vOverlayThickness = OverlayThicknessDefault
        End Try
        Dim vMinOverlayThickness As Double
        Try
            vMinOverlayThickness = paramDoubles.Value("MinOverlayThickness")
        Catch
            vMinOverlayThickness = MinOverlayThicknessDefault
        End Try
        Dim vFrictionCourseThickness As Double
        Try
            vFrictionCourseThickness = paramDoubles.Value("FrictionCourseThickness")
        Catch
            vFrictionCourseThickness = FrictionCourseThicknessDefault
        End Try
        Dim vLayoutModeSurfaceSlope As Double
        Try
            vLayoutModeSurfaceSlope = paramDoubles.Value("LayoutModeSurfaceSlope")
        Catch
            vLayoutModeSurfaceSlope = LayoutModeSurfaceSlopeDefault
        End Try
        Dim vDeltaElevationToSurface As Double
        Try
            vDeltaElevationToSurface = paramDoubles.Value("LayoutModeDeltaElevationToSurface")
        Catch
            vDeltaElevationToSurface = LayoutModeDeltaElevationToSurfaceDefault
        End Try

        Dim vSide As Integer
        Try
            vSide = paramLongs.Value("Side")
        Catch
            vSide = SideDefault
        End Try

        'Flip Side DesiredSlope and SurfaceSlope
        Dim flipSlope As Double = 1.0 'Right side default
        ' flipSlope turns side-neutral distances into signed offsets. The right side (Side 0, or
        ' any value other than 1) builds toward positive offsets and the left side (Side 1) toward
        ' negative ones. Reported slopes are multiplied by it so that both sides read in the same
        ' offset direction.
        If vSide = 1 Then flipSlope = -1.0 'Flip Slope if left

        'At the start of a region initialize the global side bookkeeping values
        If Math.Abs(corridorState.CurrentStation - corridorState.CurrentRegionStartStation) < 0.0000000001 Then
            Dim foundValue As Integer
            Try
                foundValue = paramGlobalLongs.Value("FirstSideFound")
            Catch ex As Exception
                paramGlobalLongs.Add("FirstSideFound", 2)
            End Try
            Try
                foundValue = paramGlobalLongsMaxRight.Value("MaxRightSAs")
            Catch ex As Exception
                paramGlobalLongsMaxRight.Add("MaxRightSAs", 0)
            End Try
            Try
                foundValue = paramGlobalLongsMaxLeft.Value("MaxLeftSAs")
            Catch ex As Exception
                paramGlobalLongsMaxLeft.Add("MaxLeftSAs", 0)
            End Try
        End If
        Dim rightSideCounter As Integer = 0
        Dim rightSideFinal As Integer = 0
        Dim leftSideCounter As Integer = 0
        Dim leftSideFinal As Integer = 0
        ' Counters advance only while drawing; in any other mode both stay 0. Each side remembers
        ' the last station it saw. The first instance on that side at a new station resets the
        ' counter to 1, and later instances at the same station count up, so two right-side
        ' instances at one station get 1 and 2.
        If corridorState.Mode = CorridorMode.Drawing Then
            ' -9999.0 is kept when the stored station cannot be read, so the first visit takes the
            ' new-station branch.
            Dim lastRightStation As Double = -9999.0
            Dim lastLeftStation As Double = -9999.0
            If Not vSide = 1 Then 'Right
                With paramGlobalLongs
                    ' While FirstSideFound is still 2, the first side to run claims it: 0 for the
                    ' right here, 1 for the left below. The end-of-region test uses this value to
                    ' tell which side runs last.
                    If .Value("FirstSideFound") = 2 Then
                        .Add("FirstSideFound", 0)
                    End If
                End With
                With paramGlobalDoubles
                    Try
                        lastRightStation = .Value("LastRightStation")
                    Catch ex As Exception
                    End Try

                    If Not corridorState.CurrentStation = lastRightStation Then
                        .Add("LastRightStation", corridorState.CurrentStation)
                        paramGlobalLongsMaxRight.Add("RightsideCounter", 1)
                        rightSideCounter = 1
                    Else
                        Try
                            ' Reading the stored counter throws only if it was never added; in
                            ' that case numbering restarts at 1.
                            rightSideCounter = paramGlobalLongsMaxRight.Value("RightsideCounter") + 1
                        Catch ex As Exception
                            rightSideCounter = 1
                        End Try
                        paramGlobalLongsMaxRight.Add("RightsideCounter", rightSideCounter)
                    End If

                End With
            Else
                With paramGlobalLongs
                    If .Value("FirstSideFound") = 2 Then
                        .Add("FirstSideFound", 1)
                    End If
                End With
                With paramGlobalDoubles
                    Try
                        lastLeftStation = .Value("LastLeftStation")
                    Catch ex As Exception
                    End Try

                    If Not corridorState.CurrentStation = lastLeftStation Then
                        .Add("LastLeftStation", corridorState.CurrentStation)
                        paramGlobalLongsMaxLeft.Add("LeftsideCounter", 1)
                        leftSideCounter = 1
                    Else
                        Try
                            leftSideCounter = paramGlobalLongsMaxLeft.Value("LeftsideCounter") + 1
                        Catch ex As Exception
                            leftSideCounter = 1
                        End Try
                        paramGlobalLongsMaxLeft.Add("LeftsideCounter", leftSideCounter)
                    End If

                End With
            End If
        End If
        ' MaxLeftSAs and MaxRightSAs keep the largest counter seen on each side, which is the
        ' number of instances per side at one station. The end-of-region test waits for the
        ' running counter to reach this value. Counters of 0, outside drawing mode, never raise
        ' them.
        If leftSideCounter > paramGlobalLongsMaxLeft.Value("MaxLeftSAs") Then
            paramGlobalLongsMaxLeft.Add("MaxLeftSAs", leftSideCounter)
        End If
        If rightSideCounter > paramGlobalLongsMaxRight.Value("MaxRightSAs") Then
            paramGlobalLongsMaxRight.Add("MaxRightSAs", rightSideCounter)
        End If

        'Logfile switch
        Dim vShowLogFile As Boolean = True
        Dim vShowLogFileValue As Long = ShowLogFileDefault
        Try
            vShowLogFileValue = paramLongs.Value("ShowLogFile")
        Catch ex As Exception
            vShowLogFileValue = ShowLogFileDefault
        End Try
        If vShowLogFileValue = 0 Then vShowLogFile = False

        'Get Remaining Assembly Properties
        Dim vSuperElevationType As Integer
        Try
            vSuperElevationType = paramLongs.Value("SuperelevationType")
        Catch
            vSuperElevationType = SuperelevationTypeDefault
        End Try
        Dim vHoldOverlayAtAnchorPointElevation As Integer
        Try
            vHoldOverlayAtAnchorPointElevation = paramLongs.Value("HoldOverlayAtAnchorPointElevation")
        Catch
            vHoldOverlayAtAnchorPointElevation = HoldOverlayAtAnchorPointElevationDefault
        End Try
        Dim vFlipSuperFromTarget As Integer
        Try
            vFlipSuperFromTarget = paramLongs.Value("FlipSuperFromTarget")
        Catch
            vFlipSuperFromTarget = FlipSuperFromTargetDefault
        End Try
        Dim vGeometryLogFilename As String
        Try
            vGeometryLogFilename = paramStrings.Value("GeometryLogFilename")
        Catch ex As Exception
            vGeometryLogFilename = GeometryLogFilenameDefault
        End Try
        Dim vMillLinkCode As String
        Try
            ' Each code string is the base code, a comma, then the user's value, so FormatCodes
            ' receives a comma-separated list with "," as its separator. If the read throws, only
            ' the base code is used.
            vMillLinkCode = MillLinkCodeDefault + "," + paramStrings.Value("MillLinkCode")
        Catch ex As Exception
            vMillLinkCode = MillLinkCodeDefault
        End Try
        Dim vMillShapeCode As String
        Try
            vMillShapeCode = MillShapeCodeDefault + "," + paramStrings.Value("MillShapeCode")
        Catch ex As Exception
            vMillShapeCode = MillShapeCodeDefault
        End Try
        Dim vOverlayLinkCode As String
        Try
            vOverlayLinkCode = OverlayLinkCodeDefault + "," + paramStrings.Value("OverlayLinkCode")
        Catch ex As Exception
            vOverlayLinkCode = OverlayLinkCodeDefault
        End Try
        Dim vOverlayShapeCode As String
        Try
            vOverlayShapeCode = OverlayShapeCodeDefault + "," + paramStrings.Value("OverlayShapeCode")
        Catch ex As Exception
            vOverlayShapeCode = OverlayShapeCodeDefault
        End Try
        Dim vFrictionCourseLinkCode As String
        Try
            vFrictionCourseLinkCode = FrictionCourseLinkCodeDefault + "," + paramStrings.Value("FrictionCourseLinkCode")
        Catch ex As Exception
            vFrictionCourseLinkCode = FrictionCourseLinkCodeDefault
        End Try
        Dim vFrictionCourseShapeCode As String
        Try
            vFrictionCourseShapeCode = FrictionCourseShapeCodeDefault + "," + paramStrings.Value("FrictionCourseShapeCode")
        Catch ex As Exception
            vFrictionCourseShapeCode = FrictionCourseShapeCodeDefault
        End Try
        Dim vOverbuildLinkCode As String
        Try
            vOverbuildLinkCode = OverbuildLinkCodeDefault + "," + paramStrings.Value("OverbuildLinkCode")
        Catch ex As Exception
            vOverbuildLinkCode = OverbuildLinkCodeDefault
        End Try
        Dim vOverbuildShapeCode As String
        Try
            vOverbuildShapeCode = OverbuildShapeCodeDefault + "," + paramStrings.Value("OverbuildShapeCode")
        Catch ex As Exception
            vOverbuildShapeCode = OverbuildShapeCodeDefault
        End Try

        'Transaction Manager For Reading and Writing Objects
        Dim acadDB As Database = HostApplicationServices.WorkingDatabase
        ' Used only to open the baseline alignment for reading further down.
        Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = acadDB.TransactionManager

        ' Make sure the graphics are flushed
        Utils.FlushGraphics()

        ' Layout mode draws a fixed schematic without a surface. It builds an overlay band from
        ' the insertion point out to the full width at DesiredSlope, a mill shape below it and,
        ' when FrictionCourseThickness is positive, a friction course on top. With width 12, slope
        ' -0.02 and overlay 0.33, the overlay corners are (0,0), (12,-0.24), (12,-0.57) and
        ' (0,-0.33), with offsets negated on the left.
        If corridorState.Mode = CorridorMode.Layout Then
            Dim vLayoutModeRightOffset As Double = 0.0
            Dim vLayoutModeRightElevation As Double = 0.0
            Dim vLayoutModeVerticalOffset As Double = 0.0
            'A width of zero will crash the SA, so use a small width instead
            If vPavementStructureWidth = 0.0 Then
                vPavementStructureWidth = 0.1
            End If

            Dim newPointArray(0 To 3) As Point
            ' The first overlay corner is the insertion point itself; all layout offsets and
            ' elevations are relative to it.
            newPointArray(0) = corridorPoints.Add(vLayoutModeRightOffset, vLayoutModeRightElevation, String.Empty)

            vLayoutModeRightOffset = vPavementStructureWidth * flipSlope

            'Keep overlay at a reasonable elevation that will not cause errors
            vLayoutModeRightElevation = vPavementStructureWidth * vDesiredSlope
            ' Only this outside top corner carries the overlay point code.
            newPointArray(1) = corridorPoints.Add(vLayoutModeRightOffset, vLayoutModeRightElevation, FDOTSAUtilities.FormatCodes(OverlayPointCodeDefault, ","))

            vLayoutModeRightElevation -= vOverlayThickness
            newPointArray(2) = corridorPoints.Add(vLayoutModeRightOffset, vLayoutModeRightElevation, String.Empty)

            vLayoutModeRightOffset = 0.0
            vLayoutModeRightElevation = -(vOverlayThickness)
            newPointArray(3) = corridorPoints.Add(vLayoutModeRightOffset, vLayoutModeRightElevation, String.Empty)

            'Build overlay subassembly links
            Dim oNewLinkArray(0 To 3) As Link
            oNewLinkArray(0) = corridorLinks.Add(newPointArray(0), newPointArray(1), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))
            oNewLinkArray(1) = corridorLinks.Add(newPointArray(1), newPointArray(2), String.Empty)
            oNewLinkArray(2) = corridorLinks.Add(newPointArray(2), newPointArray(3), String.Empty)
            oNewLinkArray(3) = corridorLinks.Add(newPointArray(3), newPointArray(0), String.Empty)

            'Build existing ground subassembly links
            Dim newExistingGroundPointArray(0 To 3) As Point
            ' The mill box reuses the overlay's lower corners and rises MillDepth above them. With
            ' MillDepth equal to the overlay thickness (both 0.33 by default), its top edge
            ' coincides with the overlay top.
            newExistingGroundPointArray(0) = corridorPoints.Add(newPointArray(3).Offset, newPointArray(3).Elevation + vMillDepth, String.Empty)
            newExistingGroundPointArray(1) = corridorPoints.Add(newPointArray(3).Offset, newPointArray(3).Elevation, String.Empty)
            newExistingGroundPointArray(2) = corridorPoints.Add(newPointArray(2).Offset, newPointArray(2).Elevation, String.Empty)
            newExistingGroundPointArray(3) = corridorPoints.Add(newExistingGroundPointArray(2).Offset, newExistingGroundPointArray(2).Elevation + vMillDepth, String.Empty)

            Dim newExistingGroundLinkArray(0 To 3) As Link
            newExistingGroundLinkArray(0) = corridorLinks.Add(newExistingGroundPointArray(0), newExistingGroundPointArray(1), String.Empty)
            newExistingGroundLinkArray(1) = corridorLinks.Add(newExistingGroundPointArray(1), newExistingGroundPointArray(2), String.Empty)
            newExistingGroundLinkArray(2) = corridorLinks.Add(newExistingGroundPointArray(2), newExistingGroundPointArray(3), String.Empty)
            newExistingGroundLinkArray(3) = corridorLinks.Add(newExistingGroundPointArray(3), newExistingGroundPointArray(0), String.Empty)

            'Build the mill shape
            corridorShapes.Add(newExistingGroundLinkArray, FDOTSAUtilities.FormatCodes(vMillShapeCode, ","))

            'Build the Overlay Shape
            Dim oNewShape As Shape = corridorShapes.Add(oNewLinkArray, FDOTSAUtilities.FormatCodes(vOverlayShapeCode, ","))
            'Add the friction course
            If vFrictionCourseThickness > 0.0 Then
                Dim newFrictonCoursePointArray(0 To 3) As Point
                ' The friction course copies the overlay's top edge and stacks
                ' FrictionCourseThickness above it. Its top link carries the friction course link
                ' code.
                newFrictonCoursePointArray(0) = corridorPoints.Add(newPointArray(0).Offset, newPointArray(0).Elevation, String.Empty)
                newFrictonCoursePointArray(1) = corridorPoints.Add(newPointArray(1).Offset, newPointArray(1).Elevation, String.Empty)
                newFrictonCoursePointArray(2) = corridorPoints.Add(newFrictonCoursePointArray(1).Offset, newFrictonCoursePointArray(1).Elevation + vFrictionCourseThickness, FDOTSAUtilities.FormatCodes(FrictionCoursePointCodeDefault, ","))
                newFrictonCoursePointArray(3) = corridorPoints.Add(newFrictonCoursePointArray(0).Offset, newFrictonCoursePointArray(0).Elevation + vFrictionCourseThickness, String.Empty)

                Dim frictonCourseLinkArray(0 To 3) As Link
                frictonCourseLinkArray(0) = corridorLinks.Add(newFrictonCoursePointArray(0), newFrictonCoursePointArray(1), String.Empty)
                frictonCourseLinkArray(1) = corridorLinks.Add(newFrictonCoursePointArray(1), newFrictonCoursePointArray(2), String.Empty)
                frictonCourseLinkArray(2) = corridorLinks.Add(newFrictonCoursePointArray(2), newFrictonCoursePointArray(3), FDOTSAUtilities.FormatCodes(vFrictionCourseLinkCode, ","))
                frictonCourseLinkArray(3) = corridorLinks.Add(newFrictonCoursePointArray(3), newFrictonCoursePointArray(0), String.Empty)

                Dim oFrictionCourseShape As Shape = corridorShapes.Add(frictonCourseLinkArray, FDOTSAUtilities.FormatCodes(vFrictionCourseShapeCode, ","))
            End If

            'Set Current Slope Param
            paramDoubles.Add("DesiredSlope", vDesiredSlope * flipSlope)
        Else
            'Must have a Target Surface to continue
            Dim millID As ObjectId
            ' Without a TargetSurface the method records an error and returns before any geometry
            ' is added.
            Try
                millID = logicalParams.Value("TargetSurface")
            Catch
                FDOTSAUtilities.RecordError(corridorState, CType(&H80040004, CorridorError), "TargetSurface", "FenteRen")
                Exit Sub
            End Try

            'Alignment and origin Id
            Dim baseIDObjectId As ObjectId = Nothing
            ' GetAlignmentAndOrigin fills the baseline id and the insertion point. Every added
            ' point's elevation below is measured from that point's Elevation.
            Dim pimAlignOrigin As New PointInMem
            FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, baseIDObjectId, pimAlignOrigin)

            ' The alignment supplies the superelevation lookup, and its name goes into the log
            ' header.
            Dim vAlignment As Alignment = tm.GetObject(baseIDObjectId, OpenMode.ForRead, False, True)

            'Offset, station and elevation found on the offset targets
            Dim FoundOffset As Double = 0.0
            Dim FoundStation As Double = 0.0
            Dim FoundElevation As Double = 0.0

            'Acquire the offset targets for Inside and Outside Edge and the Mill Width if they exist
            Dim vInsideOffsetTargets As WidthOffsetTarget = Nothing
            Try
                vInsideOffsetTargets = logicalParamsOffsetTargets.Value("InsideWidthTarget")
            Catch ex As Exception
                'vInsideOffsetTargets stays Nothing if not found
            End Try
            Dim vOutsideOffsetTargets As WidthOffsetTarget = Nothing
            Try
                vOutsideOffsetTargets = logicalParamsOffsetTargets.Value("OutsideWidthTarget")
            Catch ex As Exception
                'vOutsideOffsetTargets stays Nothing if not found
            End Try
            Dim vMillOffsetTargets As WidthOffsetTarget = Nothing
            Try
                vMillOffsetTargets = logicalParamsOffsetTargets.Value("MillWidthTarget")
            Catch ex As Exception
                'vMillOffsetTargets stays Nothing if not found
            End Try

            'Original Offset Is for Current Line
            Dim vOriginal_Offset As Double = corridorState.CurrentOffset
            If Not vInsideOffsetTargets Is Nothing Then
                'Found Inside Offset Target. Use this for Inside Target Offset point for all calculations
                If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(baseIDObjectId, corridorState.CurrentStation, vInsideOffsetTargets, FoundOffset, FoundStation, FoundElevation) Then
                    ' The target replaces the numeric value with the distance measured outward
                    ' from the insertion point. On the right, a target at 7.0 with CurrentOffset
                    ' 5.0 gives 2.0. On the left, a target at -8.0 with CurrentOffset -5.0 gives
                    ' (-8 + 5) × -1 = 3.0. If CalcAlignmentOffsetToThisAlignment returns False,
                    ' the previous value stays.
                    vInsideSampleOffset = (FoundOffset - corridorState.CurrentOffset) * flipSlope
                End If
            End If
            If Not vOutsideOffsetTargets Is Nothing Then
                If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(baseIDObjectId, corridorState.CurrentStation, vOutsideOffsetTargets, FoundOffset, FoundStation, FoundElevation) Then
                    vOutsideSampleOffset = (FoundOffset - corridorState.CurrentOffset) * flipSlope
                End If
            End If
            If Not vMillOffsetTargets Is Nothing Then
                If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(baseIDObjectId, corridorState.CurrentStation, vMillOffsetTargets, FoundOffset, FoundStation, FoundElevation) Then
                    ' The mill width target sets the width as an unsigned distance, so it works on
                    ' either side without flipSlope.
                    vPavementStructureWidth = Math.Abs(FoundOffset - corridorState.CurrentOffset)
                End If
            End If
            ' A non-positive width, from the parameter or a target, ends the method with no
            ' geometry and no log row for this station.
            If vPavementStructureWidth <= 0.0 Then Exit Sub 'No Mill if width zero

            'Distance between the inside and outside sample offsets
            Dim prevailingSlope As Double = System.Math.Abs(vOutsideSampleOffset - vInsideSampleOffset)

            Dim surfaceElevationAtInsideSample As Double = 0.0
            Dim surfaceElevationAtOutsideSample As Double = 0.0
            Dim surfaceElevationAtOrigin As Double = 0.0
            Dim surfaceElevationAtOutsideOffsetTarget As Double = 0.0

            'Get the existing ground elevations
            FDOTSAUtilities.CalcElevationOnSurface(millID, baseIDObjectId, corridorState.CurrentStation, corridorState.CurrentOffset, surfaceElevationAtOrigin)
            ' Sample positions are signed with flipSlope so that they lie on this subassembly's
            ' side of the insertion point.
            FDOTSAUtilities.CalcElevationOnSurface(millID, baseIDObjectId, corridorState.CurrentStation, corridorState.CurrentOffset + vInsideSampleOffset * flipSlope, surfaceElevationAtInsideSample)
            FDOTSAUtilities.CalcElevationOnSurface(millID, baseIDObjectId, corridorState.CurrentStation, corridorState.CurrentOffset + vOutsideSampleOffset * flipSlope, surfaceElevationAtOutsideSample)

            'Calculate actual road Cross Slope between the sample offsets
            Dim vCrossSlope As Double = (surfaceElevationAtOutsideSample - surfaceElevationAtInsideSample) / prevailingSlope
            vSurfaceSlope = vCrossSlope * flipSlope 'Reporting Value

            'Select Superelevation
            If vSuperElevationType <> 0 Then
                Try
                    vDesiredSlope = FDOTSAUtilities.GetSuperElevation(corridorState, vAlignment, vSide, vSuperElevationType)
                Catch ex As Exception
                End Try
            End If
            ' vSuperElevation, the target after any superelevation lookup, drives the scenario
            ' arithmetic below and is logged as the desired slope.
            vSuperElevation = vDesiredSlope 'Reporting Value
            ' Forms the accepted band around the target: -0.02 with both tolerances at 0.05 gives
            ' -0.07 to 0.03. The in-tolerance branch below uses strict comparisons; scenarios 3
            ' and 4 use inclusive ones.
            Dim vUpperSuperElevationRange As Double = vDesiredSlope + vUpperSlopeTolerance
            Dim vLowerSuperElevationRange As Double = vDesiredSlope - vLowerSlopeTolerance

            'Get Pavement Cross Slope
            FDOTSAUtilities.CalcElevationOnSurface(millID, baseIDObjectId, corridorState.CurrentStation, corridorState.CurrentOffset, surfaceElevationAtOrigin)
            FDOTSAUtilities.CalcElevationOnSurface(millID, baseIDObjectId, corridorState.CurrentStation, corridorState.CurrentOffset + vPavementStructureWidth * flipSlope, surfaceElevationAtOutsideOffsetTarget)
            vSurfaceSlope = (surfaceElevationAtOutsideOffsetTarget - surfaceElevationAtOrigin) / vPavementStructureWidth

            Dim vMillArray(0 To 3) As Point
            Dim vNewLinkArray(0 To 2) As Link
            vDesignOverlayThickness = vOverlayThickness
            ' The inside top corner sits on the surface, relative to the insertion elevation. Both
            ' branches give surface minus origin, because the Abs branch only runs when that
            ' difference is not negative. For example, origin 100.50 over surface 100.00 gives
            ' -0.50, and origin 100.00 under surface 100.30 gives 0.30.
            If pimAlignOrigin.Elevation > surfaceElevationAtOrigin Then
                vMillArray(0) = corridorPoints.Add(0.0, surfaceElevationAtOrigin - pimAlignOrigin.Elevation, String.Empty)
            Else
                vMillArray(0) = corridorPoints.Add(0.0, Math.Abs(surfaceElevationAtOrigin - pimAlignOrigin.Elevation), String.Empty)
            End If
            ' The outside top corner follows the surface: the inside corner minus the surface drop
            ' across the width, which equals the outer-edge surface elevation minus the origin
            ' elevation. Points 0 and 1 are the mill's top corners; points 3 and 2, added below,
            ' are its inside and outside bottom corners.
            vMillArray(1) = corridorPoints.Add(vPavementStructureWidth * flipSlope, vMillArray(0).Elevation - (surfaceElevationAtOrigin - surfaceElevationAtOutsideOffsetTarget), String.Empty)
            'Fix when mill exceeds overlay height
            If vHoldOverlayAtAnchorPointElevation = 1 Then vOverlayThickness = vMillDepth - vFrictionCourseThickness

            ' Depth limits are compared after rounding to four decimals, so 0.67004 does not
            ' exceed 0.67. A depth outside the limits records an error and draws only a coded link
            ' across the mill's top corners. In that case no shapes are built and no log row is
            ' stored for this station, because the logging sits in the final Else.
            If Math.Round(vMillDepth, 4) > Math.Round(vMaxMillDepth, 4) Then
                'Error condition which exceeds input
                FDOTSAUtilities.RecordError(corridorState, CType(&H80040018, CorridorError), "Mill Depth > Maximum Mill Depth", "FenteRen")
                ' The link joins the two top corners and carries the literal code Mill and Overlay
                ' Error.
                Dim ErrorLink As Link = corridorLinks.Add(vMillArray(0), vMillArray(1), "Mill and Overlay Error")
            ElseIf Math.Round(vMillDepth, 4) < Math.Round(vMinMillDepth, 4) Then
                'Error condition which exceeds input
                FDOTSAUtilities.RecordError(corridorState, CType(&H80040018, CorridorError), "Mill Depth < Minimum Mill Depth", "FenteRen")
                Dim ErrorLink As Link = corridorLinks.Add(vMillArray(0), vMillArray(1), "Mill and Overlay Error")
            Else
                ' When the minimum, maximum and requested depths all round to the same value, the
                ' mill is fixed. Its bottom is placed MillDepth below the insertion elevation, not
                ' below the surface, so both bottom corners sit at -0.33 by default whatever the
                ' surface does.
                If (Math.Round(vMinMillDepth, 4) = Math.Round(vMaxMillDepth, 4)) AndAlso Math.Round(vMinMillDepth, 4) = Math.Round(vMillDepth, 4) Then
                    'Human input forces to Fixed Mill
                    vMillArray(2) = corridorPoints.Add(vPavementStructureWidth * flipSlope, -vMillDepth, String.Empty)
                    vMillArray(3) = corridorPoints.Add(0.0, -vMillDepth, String.Empty)
                    vInsideMillPositiveDepth = (vMillDepth)
                    vOutsideMillPositiveDepth = (vMillDepth)
                    vMillArray(0).Offset = vMillArray(3).Offset 'have to maintain boundary on the right
                    vCumulativeOverlayThickness = vOverlayThickness - vDeltaThickness
                    ' Setting vFinalizeRow makes BuildShapes add the overbuild wedge. The trailing
                    ' True argument selects the fixed-mill wedge rules, which choose the anchored
                    ' edge from the slope of the bottom.
                    vFinalizeRow = True
                    BuildShapes(corridorState, _
                                           surfaceElevationAtOrigin, pimAlignOrigin, vMillDepth, _
                                           vPavementStructureWidth, flipSlope, surfaceElevationAtOutsideOffsetTarget, _
                                           millID, baseIDObjectId, vMillLinkCode, vMillShapeCode, vOverlayLinkCode, _
                                           vOverlayShapeCode, vFrictionCourseLinkCode, _
                                           vFrictionCourseShapeCode, vOverbuildLinkCode, vOverbuildShapeCode, vOverlayThickness, _
                                           vMinOverlayThickness, vFrictionCourseThickness, vMillArray, corridorPoints, corridorLinks, _
                                           corridorShapes, vInside2DArea, vOverlay2DArea, vFrictionCourse2DArea, vOverbuild2DArea, _
                                           HighInsidePointOffset, HighInsidePointElevation, HighOutsidePointOffset, HighOutsidePointElevation, _
                                           vCumulativeOverlayThickness, vInsideOverbuildThickness, vOutsideOverbuildThickness, vInsideMillPositiveDepth, _
                                           vOutsideMillPositiveDepth, vFinalizeRow, vMinOverbuildThickness, vMaxOverbuildThickness, vSuperElevation, _
                                           vActualSuperElevation, vLowerSlopeTolerance, vUpperSlopeTolerance, vHoldOverlayAtAnchorPointElevation, _
                                           vSide, commentString, True)
                ElseIf vCrossSlope < vUpperSuperElevationRange AndAlso vCrossSlope > vLowerSuperElevationRange Then
                    'Already within slope tolerance
                    vMillArray(2) = corridorPoints.Add(vPavementStructureWidth * flipSlope, vMillArray(1).Elevation - vMillDepth, String.Empty)
                    ' When the sampled cross slope lies strictly inside the band, the mill follows
                    ' the surface at constant depth. Each bottom corner is MillDepth below its top
                    ' corner, so the bottom keeps the existing slope, and no wedge is built
                    ' because vFinalizeRow is still False.
                    vMillArray(3) = corridorPoints.Add(0.0, vMillArray(0).Elevation - vMillDepth, String.Empty)
                    vInsideMillPositiveDepth = (vMillDepth)
                    vOutsideMillPositiveDepth = (vMillDepth)
                    vMillArray(0).Offset = vMillArray(3).Offset 'have to maintain boundary on the right
                    ' Holding the anchor elevation sizes the overlay so that overlay plus friction
                    ' course refill from the inside bottom corner back up to the insertion
                    ' elevation. A bottom at -0.43 with no friction course gives 0.43.
                    If vHoldOverlayAtAnchorPointElevation <> 0 Then
                        vCumulativeOverlayThickness = Math.Abs(vMillArray(3).Elevation) - vFrictionCourseThickness
                    Else
                        vCumulativeOverlayThickness = vOverlayThickness
                    End If
                    BuildShapes(corridorState, _
                                           surfaceElevationAtOrigin, pimAlignOrigin, vMillDepth, _
                                           vPavementStructureWidth, flipSlope, surfaceElevationAtOutsideOffsetTarget, _
                                           millID, baseIDObjectId, vMillLinkCode, vMillShapeCode, vOverlayLinkCode, _
                                           vOverlayShapeCode, vFrictionCourseLinkCode, _
                                           vFrictionCourseShapeCode, vOverbuildLinkCode, vOverbuildShapeCode, vOverlayThickness, _
                                           vMinOverlayThickness, vFrictionCourseThickness, vMillArray, corridorPoints, corridorLinks, _
                                           corridorShapes, vInside2DArea, vOverlay2DArea, vFrictionCourse2DArea, vOverbuild2DArea, _
                                           HighInsidePointOffset, HighInsidePointElevation, HighOutsidePointOffset, HighOutsidePointElevation, _
                                           vCumulativeOverlayThickness, vInsideOverbuildThickness, vOutsideOverbuildThickness, vInsideMillPositiveDepth, _
                                           vOutsideMillPositiveDepth, vFinalizeRow, vMinOverbuildThickness, vMaxOverbuildThickness, vSuperElevation, _
                                           vActualSuperElevation, vLowerSlopeTolerance, vUpperSlopeTolerance, vHoldOverlayAtAnchorPointElevation, _
                                           vSide, commentString)
                Else
                    'Find solution covering all cases
                    Dim detourSlopeInRange As Boolean = False
                    ' Four scenarios are tried in order, and the first one that fits wins. x1,y1
                    ' and x2,y2 end up as the inside and outside bottom corners used at the end.
                    ' If none fits, no geometry is built and only the warning reaches the log row.
                    Dim x1 As Double
                    Dim y1 As Double
                    Dim x2 As Double
                    Dim y2 As Double

                    'Limits of the mill base at the inside and outside edges
                    Dim vOverlayThicknessDepth As Double = vMillArray(0).Elevation - vMaxMillDepth
                    Dim vMillMininumDepth As Double = vMillArray(0).Elevation - vMinMillDepth
                    Dim vOverlayThicknessSurface As Double = vMillArray(1).Elevation - vMaxMillDepth
                    Dim vMillMininumSurface As Double = vMillArray(1).Elevation - vMinMillDepth

                    'Scenario 1: Mill the inside edge to the mill depth and run the slope outward
                    x1 = vMillArray(0).Offset
                    ' The slope is applied as vSuperElevation times the width, without flipSlope,
                    ' because elevations do not change sign with the side. Width 12, slope -0.02,
                    ' inside surface 0.0 and MillDepth 0.33 give y1 = -0.33 and y2 = -0.57; these
                    ' are accepted only if -0.57 lies within the outside limits.
                    y1 = vMillArray(0).Elevation - vMillDepth
                    x2 = x1 + vPavementStructureWidth * flipSlope
                    y2 = y1 + vSuperElevation * vPavementStructureWidth
                    ' Both limits are inclusive.
                    If y2 >= vOverlayThicknessSurface AndAlso y2 <= vMillMininumSurface Then detourSlopeInRange = True

                    'Scenario 2: Mill the outside edge to the mill depth and run the slope inward
                    If detourSlopeInRange = False Then
                        ' Mirrors scenario 1 from the outside edge. y2 is MillDepth below the
                        ' outside surface and y1 is found by running the slope back inward; only
                        ' the inside limits are checked.
                        x2 = vMillArray(1).Offset
                        y2 = vMillArray(1).Elevation - vMillDepth
                        x1 = x2 - vPavementStructureWidth * flipSlope
                        y1 = y2 - vSuperElevation * vPavementStructureWidth
                        If y1 >= vOverlayThicknessDepth AndAlso y1 <= vMillMininumDepth Then detourSlopeInRange = True
                    End If

                    'Scenario 3: Mill one edge to the maximum mill depth
                    If detourSlopeInRange = False Then
                        ' Drops one edge to MaxMillDepth: the outside edge for a falling or flat
                        ' target, the inside edge for a rising one. Multiplying by flipSlope
                        ' cancels the signed x difference, so vSlopeParadigm is the outward slope
                        ' and equals the target here. The check then also requires both corners to
                        ' lie within their depth limits.
                        Dim vSlopeParadigm As Double = 0.0
                        If vDesiredSlope <= 0 Then
                            x2 = vMillArray(1).Offset
                            y2 = vMillArray(1).Elevation - vMaxMillDepth
                            x1 = vMillArray(0).Offset
                            y1 = y2 - vPavementStructureWidth * vSuperElevation
                            vSlopeParadigm = (y2 - y1) / (x2 - x1) * flipSlope
                        Else
                            x1 = vMillArray(0).Offset
                            y1 = vMillArray(0).Elevation - vMaxMillDepth
                            x2 = x1 + vPavementStructureWidth * flipSlope
                            y2 = y1 + vPavementStructureWidth * vSuperElevation
                            vSlopeParadigm = (y2 - y1) / (x2 - x1) * flipSlope
                        End If
                        If vSlopeParadigm <= vUpperSuperElevationRange AndAlso vSlopeParadigm >= vLowerSuperElevationRange AndAlso y1 >= vOverlayThicknessDepth AndAlso y1 <= vMillMininumDepth AndAlso y2 >= vOverlayThicknessSurface AndAlso y2 <= vMillMininumSurface Then
                            detourSlopeInRange = True
                        End If
                    End If

                    'Scenario 4: Mill between minimum and maximum depths and overbuild
                    If detourSlopeInRange = False Then
                        ' Lets the bottom slope differ from the target and relies on an overbuild
                        ' wedge to restore it. For a falling target, the inside is milled to the
                        ' minimum and the outside to the maximum depth, and that bottom slope must
                        ' lie within the band. For a rising target, the test uses a wedge top that
                        ' starts MinOverbuildThickness above the inside bottom and rises at
                        ' DesiredSlope, giving (width × slope − MinOverbuildThickness) / width.
                        Dim vSlopeMinMax As Double
                        If vDesiredSlope <= 0 Then
                            x1 = vMillArray(0).Offset
                            y1 = vMillArray(0).Elevation - vMinMillDepth
                            x2 = x1 + vPavementStructureWidth * flipSlope
                            y2 = vMillArray(1).Elevation - vMaxMillDepth
                            vSlopeMinMax = (y2 - y1) / (x2 - x1) * flipSlope
                        Else
                            x1 = vMillArray(0).Offset
                            y1 = vMillArray(0).Elevation - vMaxMillDepth
                            x2 = x1 + vPavementStructureWidth * flipSlope
                            y2 = vMillArray(1).Elevation - vMinMillDepth
                            Dim yOverbuildOutside As Double
                            Dim yOverbuildInside As Double = y1 + vMinOverbuildThickness
                            yOverbuildOutside = y1 + vPavementStructureWidth * vDesiredSlope
                            vSlopeMinMax = (yOverbuildOutside - yOverbuildInside) / (x2 - x1) * flipSlope
                        End If
                        ' Example: inside surface 0.0, outside -1.2 across width 12, with the
                        ' defaults. Scenarios 1 to 3 miss their depth limits, and here (-1.87 +
                        ' 0.001) / 12 ≈ -0.156 is below -0.07, so the row receives the no-solution
                        ' warning.
                        If vSlopeMinMax <= vUpperSuperElevationRange AndAlso vSlopeMinMax >= vLowerSuperElevationRange Then
                            detourSlopeInRange = True
                            ' Only this scenario requests the overbuild wedge.
                            vFinalizeRow = True
                        Else
                            detourSlopeInRange = False
                        End If
                    End If

                    'No Solution Found, Flag a WARNING in Comment Field
                    If detourSlopeInRange = True Then
                        ' The successful scenario's y1 and y2 become the bottom corners at the
                        ' existing inside and outside offsets.
                        vMillArray(2) = corridorPoints.Add(vMillArray(1).Offset, y2, "")
                        vMillArray(3) = corridorPoints.Add(vMillArray(0).Offset, y1, "")
                        ' With the anchor held, the overlay thickness is the depth of the inside
                        ' bottom below the insertion elevation less the friction course: y1 =
                        ' -0.67 with a 0.05 friction course gives 0.62.
                        If vHoldOverlayAtAnchorPointElevation = 1 Then
                            vCumulativeOverlayThickness = Math.Abs(y1) - vFrictionCourseThickness
                        Else
                            vCumulativeOverlayThickness = vOverlayThickness
                        End If
                        BuildShapes(corridorState, _
                                                   surfaceElevationAtOrigin, pimAlignOrigin, vMillDepth, _
                                                   vPavementStructureWidth, flipSlope, surfaceElevationAtOutsideOffsetTarget, _
                                                   millID, baseIDObjectId, vMillLinkCode, vMillShapeCode, vOverlayLinkCode, _
                                                   vOverlayShapeCode, vFrictionCourseLinkCode, _
                                                   vFrictionCourseShapeCode, vOverbuildLinkCode, vOverbuildShapeCode, vOverlayThickness, _
                                                   vMinOverlayThickness, vFrictionCourseThickness, vMillArray, corridorPoints, corridorLinks, _
                                                   corridorShapes, vInside2DArea, vOverlay2DArea, vFrictionCourse2DArea, vOverbuild2DArea, _
                                                   HighInsidePointOffset, HighInsidePointElevation, HighOutsidePointOffset, HighOutsidePointElevation, _
                                                   vCumulativeOverlayThickness, vInsideOverbuildThickness, vOutsideOverbuildThickness, vInsideMillPositiveDepth, _
                                                   vOutsideMillPositiveDepth, vFinalizeRow, vMinOverbuildThickness, vMaxOverbuildThickness, vSuperElevation, _
                                                   vActualSuperElevation, vLowerSlopeTolerance, vUpperSlopeTolerance, vHoldOverlayAtAnchorPointElevation, _
                                                   vSide, commentString)
                    Else 'No Solution - Issue A Warning
                        commentString = "WARNING: No solution found within slope tolerances for milling & overbuild"
                    End If
                End If 'Main Condition Loop for Mill and Overbuild

                'Select pertinent variables save in geometry log file
                Dim SideCounter As Integer = 0

                ' Left rows use the left counter and right rows the right counter, so the keys at
                ' one station differ by side and by instance. The row is stored even when no
                ' solution was found, with the warning as its comment.
                If vSide = 1 Then
                    Side = "Left"
                    paramGlobalLongs.Add("LeftSideFound", 1)
                    SideCounter = leftSideCounter
                Else
                    Side = "Right"
                    SideCounter = rightSideCounter
                End If
                Dim vDesiredSlopeString As String = "" 'Reverse the slope on the left side
                ' The slope written to DesiredSlope and to the log is the edge-to-edge surface
                ' slope, negated on the left. A left side that falls 0.24 outward over 12.0 is
                ' therefore reported as 0.02, the slope in the direction of increasing offset.
                If Not flipSlope = -1.0 Then
                    vDesiredSlopeString = vSurfaceSlope.ToString
                    paramDoubles.Add("DesiredSlope", vSurfaceSlope)
                Else
                    vDesiredSlopeString = (vSurfaceSlope * -1.0).ToString
                    paramDoubles.Add("DesiredSlope", vSurfaceSlope * -1.0)
                End If
                ' Each row is stored under the key station-SideN, for example 1200-Right1, so a
                ' station built again produces the same key. The value's column order must match
                ' the headers written in WriteLogFile. The ,+ and ,- markers prefix the inside
                ' sample offset and the outside setback, which is the width minus the outside
                ' sample offset, for example 12.0 − 11.0 = 1.0.
                paramGlobalStrings.Add(corridorState.CurrentStation.ToString & "-" & Side & SideCounter.ToString, _
                                                    Side & "-" & corridorState.CurrentSubassemblyName & "," & _
                                                    corridorState.CurrentStation.ToString & "," & _
                                                    pimAlignOrigin.Offset.ToString & "," & _
                                                    pimAlignOrigin.Elevation & ",+ " & _
                                                    vInsideSampleOffset.ToString & "," & _
                                                    HighInsidePointElevation.ToString & ",- " & _
                                                    (vPavementStructureWidth - vOutsideSampleOffset).ToString & "," & _
                                                    (pimAlignOrigin.Offset + vPavementStructureWidth * flipSlope).ToString & "," & _
                                                    HighOutsidePointElevation.ToString & "," & _
                                                    vDesiredSlopeString & "," & _
                                                    vSuperElevation.ToString & "," & _
                                                    (vActualSuperElevation * flipSlope).ToString & "," & _
                                                    vInsideMillPositiveDepth.ToString & "," & _
                                                    vOutsideMillPositiveDepth.ToString & "," & _
                                                    vFrictionCourseThickness.ToString & "," & _
                                                    vInsideOverbuildThickness.ToString & "," & _
                                                    vOutsideOverbuildThickness.ToString & "," & _
                                                    vCumulativeOverlayThickness.ToString & "," & _
                                                    vInside2DArea.ToString & "," & _
                                                    vOverbuild2DArea.ToString & "," & _
                                                    vOverlay2DArea.ToString & "," & _
                                                    vFrictionCourse2DArea.ToString & "," & _
                                                    commentString)
                'At the end of the region write the geometry log once the last subassembly of the last side is done
                If Math.Abs(corridorState.CurrentStation - corridorState.CurrentRegionEndStation) < 0.0000000001 Then
                    ' Decides which instance writes the log at the last station. If the right side
                    ' ran first (FirstSideFound 0), it is the left side's highest-numbered
                    ' instance, or the right side's last instance when no left instance was
                    ' counted. If the left side ran first (1), the roles swap. And binds tighter
                    ' than Or, so each of the four lines is one complete alternative.
                    If (paramGlobalLongs.Value("FirstSideFound") = 0) And (vSide = 1) And (leftSideCounter = paramGlobalLongsMaxLeft.Value("MaxLeftSAs")) Or
                   ((paramGlobalLongs.Value("FirstSideFound") = 0) And (vSide = 0) And (paramGlobalLongsMaxLeft.Value("MaxLeftSAs") = 0) And (rightSideCounter = paramGlobalLongsMaxRight.Value("MaxRightSAs"))) Or
                   ((paramGlobalLongs.Value("FirstSideFound") = 1) And (vSide = 0) And (rightSideCounter = paramGlobalLongsMaxRight.Value("MaxRightSAs"))) Or
                   ((paramGlobalLongs.Value("FirstSideFound") = 1) And (vSide = 1) And (paramGlobalLongsMaxRight.Value("MaxRightSAs") = 0) And (leftSideCounter = paramGlobalLongsMaxLeft.Value("MaxLeftSAs"))) Then
                        ' The alignment's name goes into the file header, and vShowLogFile decides
                        ' whether the finished file is opened.
                        PrepareLogOutput(corridorState, vGeometryLogFilename, paramGlobalStrings, vAlignment.Name, vShowLogFile)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the layers below and above the mill bottom for one station. millPtArray holds the
    ''' inside (0) and outside (1) top corners on the surface and the outside (2) and inside (3)
    ''' bottom corners, all relative to the insertion point, while oOrigin and the surface
    ''' elevations are absolute. It adds mill shapes where the bottom cuts below the sampled surface
    ''' and overbuild shapes between each pair of crossings, then an optional wedge, the overlay and
    ''' the friction course.
    ''' </summary>
    Private Sub BuildShapes(ByVal corrState As CorridorState, _
                              ByVal surfaceElevationAtOrigin As Double, _
                              ByVal oOrigin As PointInMem, _
                              ByVal vMillDepth As Double, _
                              ByVal vPavementStructureWidth As Double, _
                              ByVal dFlip As Integer, _
                              ByVal outsideEdgePtElevation As Double, _
                              ByVal oTargetSurfaceID As ObjectId, _
                              ByVal oAlignmentID As ObjectId, _
                              ByVal vMillLinkCode As String, _
                              ByVal vMillShapeCode As String, _
                              ByVal vOverlayLinkCode As String, _
                              ByVal vOverlayShapeCode As String, _
                              ByVal vFrictionCourseLinkCode As String, _
                              ByVal vFrictionCourseShapeCode As String, _
                              ByVal vOverbuildLinkCode As String, _
                              ByVal vOverbuildShapeCode As String, _
                              ByRef vOverlayThickness As Double, _
                              ByRef vMinOverlayThickness As Double, _
                              ByVal vFrictionCourseThickness As Double, _
                              ByRef millPtArray() As Point, _
                              ByRef corridorPoints As PointCollection, _
                              ByRef corridorLinks As LinkCollection, _
                              ByRef corridorShapes As ShapeCollection, _
                              ByRef MillArea As Double, _
                              ByRef OverlayArea As Double, _
                              ByRef FrictionCourseArea As Double, _
                              ByRef OverbuildArea As Double, _
                              ByRef HighInsidePointOffset As Double, _
                              ByRef HighInsidePointElevation As Double, _
                              ByRef HighOutsidePointOffset As Double, _
                              ByRef HighOutsidePointElevation As Double, _
                              ByRef ActualOverlayThickness As Double, _
                              ByRef InsideOverbuildThickness As Double, _
                              ByRef OutsideOverbuildThickness As Double, _
                              ByRef InsideMillDepth As Double, _
                              ByRef OutsideMillDepth As Double, _
                              ByVal OverbuildCondition As Boolean, _
                              ByVal MinOverbuildThickness As Double, _
                              ByVal MaxOverbuildThickness As Double, _
                              ByVal DesiredSlope As Double, _
                              ByRef FinalSlope As Double, _
                              ByVal LowerSlopeLimit As Double, _
                              ByVal UpperSlopeLimit As Double, _
                              ByVal HoldAnchorElevation As Boolean, _
                              ByVal Side As Integer, _
                              ByRef ErrorComment As String, _
                              Optional ByVal forcedFixedMill As Boolean = False)

        Dim localPointInMem As PointInMem
        Dim leftStationEndPoint As PointInMem
        Dim vSurfaceLinks As SampledSectionLinkCollection
        Dim millCoord As Point3dCollection
        Dim vNewLinkArray(0 To 2) As Link

        ' Starting values only; both are recomputed from the corner elevations near the end,
        ' unless an exception cuts the build short.
        InsideMillDepth = vMillDepth
        OutsideMillDepth = vMillDepth

        ' Any exception stops building, keeping the geometry already added and the ByRef values
        ' set so far; the Catch at the end flags the row through ErrorComment.
        Try

            '****************************Initialize values****************************************************
            'Create the inside edge point
            localPointInMem = New PointInMem
            'Create the outside edge point
            leftStationEndPoint = New PointInMem

            'Set the original inside edge point and outside edge point
            localPointInMem.Station = corrState.CurrentStation
            localPointInMem.Offset = oOrigin.Offset
            localPointInMem.Elevation = surfaceElevationAtOrigin
            leftStationEndPoint.Station = corrState.CurrentStation
            ' The far sampling end lies one pavement width out on this side; dFlip carries the
            ' sign of flipSlope.
            leftStationEndPoint.Offset = localPointInMem.Offset + vPavementStructureWidth * dFlip
            leftStationEndPoint.Elevation = outsideEdgePtElevation

            'Sample the surface profile between the inside edge point and the outside edge point
            vSurfaceLinks = corrState.SampleSection(oTargetSurfaceID, oAlignmentID, localPointInMem, leftStationEndPoint)

            millCoord = New Point3dCollection

            ' The transaction only hosts temporary drawing entities for the intersection. It is
            ' never committed, so disposing it rolls back the line and polyline added to model
            ' space.
            Using tr As Transaction = AcadApp.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()

                Dim doc As Document = AcadApp.DocumentManager.MdiActiveDocument
                ' Model space is opened for write only to hold those temporary entities. The
                ' bottom line runs from the inside bottom corner (3) to the outside one (2) in
                ' insertion-relative coordinates with Z = 0.
                Dim bt As BlockTable = doc.Database.BlockTableId.GetObject(OpenMode.ForWrite)
                Dim btr As BlockTableRecord = bt(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)

                'Line along the bottom of the mill
                Dim bottomline As New Line(New Point3d(millPtArray(3).Offset, millPtArray(3).Elevation, 0.0), _
                                           New Point3d(millPtArray(2).Offset, millPtArray(2).Elevation, 0.0))

                'Add the slanted line into the drawing
                btr.AppendEntity(bottomline)
                tr.AddNewlyCreatedDBObject(bottomline, True)

                'Assemble the profile data into a Polyline3d
                Dim pline As New Polyline3d()
                'Add the polyline to the drawing
                btr.AppendEntity(pline)
                tr.AddNewlyCreatedDBObject(pline, True)
                'Collection of the vertices of the polyline along the surface profile
                Dim pmillCoord As New Point3dCollection

                ' Profile offsets and elevations are taken relative to the insertion point, as the mill points
                ' are, and Z is 0, so the intersection below works in the XY plane.
                pmillCoord.Add(New Point3d(vSurfaceLinks(0).StartPointOffset - oOrigin.Offset, vSurfaceLinks(0).StartPointElevation - oOrigin.Elevation, 0.0))

                ' Get all the rest of the vertices by looping through the vSurfaceLinks
                For i As Integer = 0 To (vSurfaceLinks.Count() - 1)
                    ' Adds one vertex per link end after the first start point, so n sampled links
                    ' give n + 1 vertices tracing the surface across the width.
                    pmillCoord.Add(New Point3d(vSurfaceLinks(i).EndPointOffset - oOrigin.Offset, vSurfaceLinks(i).EndPointElevation - oOrigin.Elevation, 0.0))
                Next

                'Create the 3D polyline vertices
                For Each pt As Point3d In pmillCoord
                    Dim vert3d As New PolylineVertex3d(pt)
                    pline.AppendVertex(vert3d)
                    tr.AddNewlyCreatedDBObject(vert3d, True)
                Next
                pline.Closed = False

                'Intersect the bottom of the mill with the existing surface profile
                Dim pl As New Plane(New Point3d(0, 0, 0), _
                    New Vector3d(0, 0, 1))
                ' Crossings of the bottom line with the surface polyline, projected onto the XY
                ' plane and limited to both segments, are placed in millCoord in
                ' insertion-relative X (offset) and Y (elevation). The loop below consumes them in
                ' the order returned.
                bottomline.IntersectWith(pline, _
                    Intersect.OnBothOperands, pl, _
                    millCoord, IntPtr.Zero, IntPtr.Zero)

                tr.Dispose()
            End Using

            ' Resized before either branch; the no-crossing branch resizes it again to fit the
            ' sampled links.
            ReDim vNewLinkArray(0 To 3)
            If Not millCoord Is Nothing And millCoord.Count > 0 Then

                '****************************Links begin*************************************
                If millCoord.Count Mod 2 = 0 Then
                    Dim fillLinkCodes As SampledSectionLinkCollection
                    Dim A1 As Point
                    Dim B1 As Point
                    Dim A1ReverseCollectionTin As New PointInMem
                    Dim slantTinLnk() As Link
                    ' Each pass handles one pair of crossings, j and j + 1: the mill piece before
                    ' crossing j, then the overbuild between j and j + 1.
                    For j As Integer = 0 To (millCoord.Count() - 1) Step 2
                        ' This point is always the first crossing and is used only on the first
                        ' pass, as the end of the inside surface sample.
                        A1ReverseCollectionTin.Elevation = millCoord(0).Y
                        A1ReverseCollectionTin.Station = corrState.CurrentStation
                        A1ReverseCollectionTin.Offset = millCoord(0).X + oOrigin.Offset

                        If j = 0 Then

                            'Sample the existing ground between the inside edge and the first intersection
                            fillLinkCodes = corrState.SampleSection(oTargetSurfaceID, oAlignmentID, localPointInMem, A1ReverseCollectionTin)

                            ' Makes room for the two mill-side links plus one link per sampled
                            ' surface link.
                            ReDim slantTinLnk(0 To fillLinkCodes.Count() + 1)

                            ' The first mill piece runs from the first crossing along the bottom
                            ' to the inside bottom corner, up the inside edge to the top corner,
                            ' and back along the surface.
                            A1 = corridorPoints.Add(millPtArray(0).Offset, millPtArray(0).Elevation, String.Empty)
                            B1 = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                            ' FillPt needs no origin shift, because the intersection was already
                            ' computed in insertion-relative coordinates.
                            Dim FillPt As Point = corridorPoints.Add(millCoord(0).X, millCoord(0).Y, String.Empty)
                            slantTinLnk(0) = corridorLinks.Add(FillPt, B1, FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))
                            slantTinLnk(1) = corridorLinks.Add(B1, A1, FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))

                            'Add the rest of the surface to the first section
                            If fillLinkCodes.Count() > 0 Then
                                Dim vPt(0 To (fillLinkCodes.Count()) + 1) As Point
                                For i As Integer = 0 To (fillLinkCodes.Count() - 1)
                                    ' The first surface link starts at the inside top corner that
                                    ' A1 already holds; each later link gets its own new start
                                    ' point.
                                    If i > 0 Then
                                        A1 = corridorPoints.Add(fillLinkCodes(i).StartPointOffset - oOrigin.Offset, _
                                                                fillLinkCodes(i).StartPointElevation - oOrigin.Elevation, _
                                                                String.Empty)
                                    End If
                                    B1 = corridorPoints.Add(fillLinkCodes(i).EndPointOffset - oOrigin.Offset, _
                                                                fillLinkCodes(i).EndPointElevation - oOrigin.Elevation, _
                                                                String.Empty)
                                    slantTinLnk(i + 2) = corridorLinks.Add(A1, B1, FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))
                                Next i

                                ' AddMillShape builds the shape from new copies of the
                                ' non-zero-length links, and its area is added to MillArea.
                                Dim mill_shape As Shape = AddMillShape(slantTinLnk, vMillLinkCode, vMillShapeCode, corridorLinks, corridorShapes)
                                MillArea += FDOTSAUtilities.ShapeArea(mill_shape)

                            End If

                        Else
                            'Determine sampled section between the previous intersection and this intersection
                            A1 = corridorPoints.Add(millCoord(j - 1).X, millCoord(j - 1).Y, String.Empty)
                            B1 = corridorPoints.Add(millCoord(j).X, millCoord(j).Y, String.Empty)
                            Dim A1Left As Point = A1
                            Dim B1Left As Point = B1
                            fillLinkCodes = corrState.SampleSection(oTargetSurfaceID, oAlignmentID, A1, B1)

                            ' The bottom link takes index 0 and the surface links take 1 onward,
                            ' so the last slot stays Nothing; AddMillShape skips Nothing entries.
                            ReDim slantTinLnk(0 To fillLinkCodes.Count() + 1)

                            'Create a link connecting the two intersections
                            slantTinLnk(0) = corridorLinks.Add(B1, A1, FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))

                            If fillLinkCodes.Count() > 0 Then
                                Dim vPt(0 To (fillLinkCodes.Count() + 1)) As Point
                                For i As Integer = 0 To (fillLinkCodes.Count() - 1)
                                    'The first link starts at the first intersection
                                    If i = 0 Then
                                        A1 = A1Left
                                    Else
                                        A1 = corridorPoints.Add(fillLinkCodes(i).StartPointOffset - oOrigin.Offset, _
                                                             fillLinkCodes(i).StartPointElevation - oOrigin.Elevation, _
                                                             String.Empty)
                                    End If

                                    'The last link ends at the second intersection
                                    If i = fillLinkCodes.Count() - 1 Then
                                        B1 = B1Left
                                    Else
                                        B1 = corridorPoints.Add(fillLinkCodes(i).EndPointOffset - oOrigin.Offset, _
                                                                    fillLinkCodes(i).EndPointElevation - oOrigin.Elevation, _
                                                                    String.Empty)
                                    End If

                                    'Create a link between each successive point along the surface profile
                                    slantTinLnk(i + 1) = corridorLinks.Add(A1, B1, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.ExistingGround.Code, ","))
                                Next i
                            End If

                            Dim mill_shape As Shape = AddMillShape(slantTinLnk, vMillLinkCode, vMillShapeCode, corridorLinks, corridorShapes)
                            MillArea += FDOTSAUtilities.ShapeArea(mill_shape)
                        End If
                        ' The overbuild piece spans crossing j to crossing j + 1. Sampling needs
                        ' absolute offsets, so the origin offset is added back to each crossing's
                        ' X.
                        localPointInMem = New PointInMem
                        localPointInMem.Elevation = millCoord(j).Y
                        localPointInMem.Station = corrState.CurrentStation
                        localPointInMem.Offset = millCoord(j).X + oOrigin.Offset

                        leftStationEndPoint = New PointInMem
                        leftStationEndPoint.Elevation = millCoord(j + 1).Y
                        leftStationEndPoint.Station = corrState.CurrentStation
                        leftStationEndPoint.Offset = millCoord(j + 1).X + oOrigin.Offset

                        'Sample the overbuild section for the region between the intersections
                        vSurfaceLinks = corrState.SampleSection(oTargetSurfaceID, oAlignmentID, localPointInMem, leftStationEndPoint)

                        'Create and add the overbuild link(s)
                        Dim newLinkCodes1(0 To vSurfaceLinks.Count()) As Link

                        ' The crossing points are added again in insertion-relative offsets, with
                        ' the crossing Y used directly as the relative elevation.
                        Dim newPt As Point = corridorPoints.Add(localPointInMem.Offset - oOrigin.Offset, localPointInMem.Elevation, String.Empty)
                        Dim leftStationEndPt As Point = corridorPoints.Add(leftStationEndPoint.Offset - oOrigin.Offset, leftStationEndPoint.Elevation, String.Empty)

                        ' The bottom link from crossing j + 1 back to crossing j carries the
                        ' overbuild code; the surface links above it close the shape.
                        newLinkCodes1(0) = corridorLinks.Add(leftStationEndPt, newPt, FDOTSAUtilities.FormatCodes(vOverbuildLinkCode, ","))

                        If vSurfaceLinks.Count > 0 Then
                            Dim newPointCodes(0 To (vSurfaceLinks.Count()) + 1) As Point
                            For i As Integer = 0 To (vSurfaceLinks.Count() - 1)
                                newPt = corridorPoints.Add(vSurfaceLinks(i).StartPointOffset - oOrigin.Offset, vSurfaceLinks(i).StartPointElevation - oOrigin.Elevation, String.Empty)
                                leftStationEndPt = corridorPoints.Add(vSurfaceLinks(i).EndPointOffset - oOrigin.Offset, vSurfaceLinks(i).EndPointElevation - oOrigin.Elevation, String.Empty)
                                newLinkCodes1(i + 1) = corridorLinks.Add(newPt, leftStationEndPt, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.ExistingGround.Code, ","))
                            Next i
                        End If

                        ' The area of each pair's overbuild shape is added to OverbuildArea.
                        Dim oObShape As Shape = corridorShapes.Add(newLinkCodes1, FDOTSAUtilities.FormatCodes(vOverbuildShapeCode, ","))

                        OverbuildArea += FDOTSAUtilities.ShapeArea(oObShape)

                    Next j

                    'Add the rest of the pavement structure from the last intersection to the outside edge
                    A1 = corridorPoints.Add(millPtArray(1).Offset, millPtArray(1).Elevation, String.Empty)
                    B1 = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)

                    ' The final sample starts at the last crossing and ends at the outside top
                    ' corner, both shifted back to absolute offsets.
                    localPointInMem = New PointInMem
                    localPointInMem.Elevation = millCoord(millCoord.Count - 1).Y
                    localPointInMem.Station = corrState.CurrentStation
                    localPointInMem.Offset = millCoord(millCoord.Count - 1).X + oOrigin.Offset

                    leftStationEndPoint = New PointInMem
                    leftStationEndPoint.Elevation = A1.Elevation
                    leftStationEndPoint.Offset = A1.Offset + oOrigin.Offset
                    leftStationEndPoint.Station = corrState.CurrentStation
                    Dim leftEndPoint As Point = corridorPoints.Add(localPointInMem.Offset - oOrigin.Offset, localPointInMem.Elevation, String.Empty)

                    'Sample the surface between the last intersection and the outside edge
                    vSurfaceLinks = corrState.SampleSection(oTargetSurfaceID, oAlignmentID, localPointInMem, leftStationEndPoint)
                    ' Two mill-side links plus the sampled links, with the last slot left as
                    ' Nothing.
                    Dim newLinkCodes2(0 To vSurfaceLinks.Count() + 2) As Link

                    newLinkCodes2(0) = corridorLinks.Add(A1, B1, FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))
                    newLinkCodes2(1) = corridorLinks.Add(B1, leftEndPoint, FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))

                    ' With no sampled surface between the last crossing and the outside edge, this
                    ' last mill piece is not built.
                    If vSurfaceLinks.Count > 0 Then
                        Dim newPointCodes(0 To (vSurfaceLinks.Count()) + 1) As Point
                        For i As Integer = 0 To (vSurfaceLinks.Count() - 1)
                            A1 = corridorPoints.Add(vSurfaceLinks(i).StartPointOffset - oOrigin.Offset, vSurfaceLinks(i).StartPointElevation - oOrigin.Elevation, String.Empty)
                            B1 = corridorPoints.Add(vSurfaceLinks(i).EndPointOffset - oOrigin.Offset, vSurfaceLinks(i).EndPointElevation - oOrigin.Elevation, String.Empty)
                            newLinkCodes2(i + 2) = corridorLinks.Add(A1, B1, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.ExistingGround.Code, ","))
                        Next i
                        Dim millout_shape As Shape = AddMillShape(newLinkCodes2, vMillLinkCode, vMillShapeCode, corridorLinks, corridorShapes)
                        MillArea += FDOTSAUtilities.ShapeArea(millout_shape)
                    End If

                End If
            Else 'The bottom of the mill does not intersect the existing ground
                ' Without crossings, the bottom stays on one side of the surface across the whole
                ' width. A single mill shape is built from the three mill sides and the surface
                ' sampled at the start of the method.
                ReDim vNewLinkArray(0 To vSurfaceLinks.Count() + 2)

                'Build the mill sides and bottom
                vNewLinkArray(0) = corridorLinks.Add(millPtArray(1), millPtArray(2), FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))
                ' Side depths here are the lengths of the vertical edge links; both are
                ' overwritten later from the corner elevations.
                OutsideMillDepth = FDOTSAUtilities.LinkLength(vNewLinkArray(0))
                vNewLinkArray(1) = corridorLinks.Add(millPtArray(2), millPtArray(3), FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))
                vNewLinkArray(2) = corridorLinks.Add(millPtArray(3), millPtArray(0), FDOTSAUtilities.FormatCodes(vMillLinkCode, ","))
                InsideMillDepth = FDOTSAUtilities.LinkLength(vNewLinkArray(2))

                'Close the mill along the existing ground profile
                Dim newPointCodes(0 To (vSurfaceLinks.Count()) + 1) As Point
                ' The first surface link starts at the inside top corner and the last ends at the
                ' outside top corner, so the shape closes on shared points.
                For i As Integer = 0 To (vSurfaceLinks.Count() - 1)
                    If i = 0 Then
                        newPointCodes(i) = millPtArray(0)
                    Else
                        newPointCodes(i) = corridorPoints.Add(vSurfaceLinks(i).StartPointOffset - oOrigin.Offset, _
                                                vSurfaceLinks(i).StartPointElevation - oOrigin.Elevation, _
                                                String.Empty)
                    End If
                    If i = vSurfaceLinks.Count() - 1 Then
                        newPointCodes(i + 1) = millPtArray(1)
                    Else
                        newPointCodes(i + 1) = corridorPoints.Add(vSurfaceLinks(i).EndPointOffset - oOrigin.Offset, _
                                                vSurfaceLinks(i).EndPointElevation - oOrigin.Elevation, _
                                                String.Empty)
                    End If

                    vNewLinkArray(i + 3) = corridorLinks.Add(newPointCodes(i), newPointCodes(i + 1), FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.ExistingGround.Code, ","))
                Next i

                'Millout
                Dim mill_shape As Shape = AddMillShape(vNewLinkArray, vMillLinkCode, vMillShapeCode, corridorLinks, corridorShapes)
                MillArea += FDOTSAUtilities.ShapeArea(mill_shape)

            End If

            'High points of the mill area
            HighInsidePointOffset = oOrigin.Offset + millPtArray(0).Offset
            HighInsidePointElevation = oOrigin.Elevation

            HighOutsidePointOffset = oOrigin.Offset + millPtArray(1).Offset
            HighOutsidePointElevation = outsideEdgePtElevation

            '**************************Overbuild logic begin************************************************
            Dim vErrorComment As Boolean = False
            Dim det_OverbuildArray(0 To 3) As Point
            Dim det_OverbuildLinkArray(0 To 3) As Link
            ' OverbuildCondition is true only for a fixed mill or for scenario 4. The wedge's
            ' corners are 0 inside top, 1 outside top, 2 outside bottom and 3 inside bottom, with
            ' the bottom on the mill's bottom corners.
            If OverbuildCondition Then
                If forcedFixedMill Then
                    'Slope of the bottom of the mill
                    Dim MaximumMillSlope As Double = (millPtArray(2).Elevation - millPtArray(3).Elevation) / (millPtArray(2).Offset - millPtArray(3).Offset)
                    If dFlip = -1 Then 'Accomodate For Right And Left Side Layout
                        MaximumMillSlope = MaximumMillSlope * -1.0
                    End If
                    ' If the target falls more steeply than the bottom, the wedge is anchored at
                    ' the outside edge: its outside top is MinOverbuildThickness above the outside
                    ' bottom, and the inside top is width × slope higher. Outside bottom -0.67, a
                    ' minimum of 0.04 and a target of -0.04 over 12 give -0.63 outside and -0.15
                    ' inside. Otherwise the minimum thickness is kept at the inside edge.
                    If MaximumMillSlope < 0 Then

                        'If outside side is steeper than inside, build max slope from outside
                        If DesiredSlope < MaximumMillSlope Then

                            det_OverbuildArray(1) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation + MinOverbuildThickness, String.Empty)
                            det_OverbuildArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                            det_OverbuildArray(3) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                            det_OverbuildArray(0) = corridorPoints.Add(millPtArray(3).Offset, det_OverbuildArray(1).Elevation - (vPavementStructureWidth * DesiredSlope), String.Empty)
                        Else 'Inside Side Is Steeper Than Outside, So Build Max Slope From Inside

                            det_OverbuildArray(3) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                            det_OverbuildArray(0) = corridorPoints.Add(det_OverbuildArray(3).Offset, det_OverbuildArray(3).Elevation + MinOverbuildThickness, String.Empty)
                            det_OverbuildArray(1) = corridorPoints.Add(millPtArray(1).Offset, det_OverbuildArray(3).Elevation + (vPavementStructureWidth * DesiredSlope), String.Empty)
                            det_OverbuildArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                        End If

                    Else
                        ' A rising or flat bottom makes the same choice: a steeper target anchors
                        ' the minimum thickness at the outside, otherwise at the inside, with the
                        ' opposite top derived from width × DesiredSlope.
                        If DesiredSlope < MaximumMillSlope Then
                            'If outside side is steeper than inside, build max slope from outside
                            det_OverbuildArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                            det_OverbuildArray(1) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation + MinOverbuildThickness, String.Empty)
                            det_OverbuildArray(0) = corridorPoints.Add(millPtArray(0).Offset, det_OverbuildArray(1).Elevation - _
                                                (vPavementStructureWidth * DesiredSlope), String.Empty)
                            det_OverbuildArray(3) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                        Else 'Inside Side Is Steeper Than Outside, So Build Max Slope From Inside
                            det_OverbuildArray(3) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                            det_OverbuildArray(0) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation + MinOverbuildThickness, String.Empty)
                            det_OverbuildArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                            det_OverbuildArray(1) = corridorPoints.Add(det_OverbuildArray(2).Offset, det_OverbuildArray(0).Elevation + (vPavementStructureWidth * DesiredSlope), String.Empty)
                        End If
                    End If

                    ' Holding the anchor makes the overlay fill exactly from the wedge's inside
                    ' top up to the insertion elevation: an inside top at -0.15 gives 0.15.
                    If HoldAnchorElevation Then ActualOverlayThickness = Math.Abs(det_OverbuildArray(0).Elevation)
                Else
                    ' Non-fixed wedge: a rising or flat target anchors the minimum thickness at
                    ' the inside and rises outward. A falling target anchors it at the outside,
                    ' and the inside top is width × |DesiredSlope| higher. Outside bottom -1.27, a
                    ' minimum of 0.04 and -0.02 over 12 give tops of -1.23 outside and -0.99
                    ' inside.
                    If DesiredSlope >= 0 Then

                        det_OverbuildArray(3) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                        det_OverbuildArray(0) = corridorPoints.Add(det_OverbuildArray(3).Offset, det_OverbuildArray(3).Elevation + MinOverbuildThickness, String.Empty)
                        det_OverbuildArray(1) = corridorPoints.Add(millPtArray(1).Offset, det_OverbuildArray(0).Elevation + (vPavementStructureWidth * DesiredSlope), String.Empty)
                        det_OverbuildArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)

                    Else

                        det_OverbuildArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                        det_OverbuildArray(1) = corridorPoints.Add(det_OverbuildArray(2).Offset, det_OverbuildArray(2).Elevation + MinOverbuildThickness, String.Empty)
                        det_OverbuildArray(0) = corridorPoints.Add(millPtArray(0).Offset, det_OverbuildArray(1).Elevation + (vPavementStructureWidth * (DesiredSlope * -1.0)), String.Empty)
                        det_OverbuildArray(3) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                    End If
                End If

                'Draw the overbuild shape
                det_OverbuildLinkArray(0) = corridorLinks.Add(det_OverbuildArray(0), det_OverbuildArray(1), String.Empty)
                det_OverbuildLinkArray(1) = corridorLinks.Add(det_OverbuildArray(1), det_OverbuildArray(2), String.Empty)
                OutsideOverbuildThickness = FDOTSAUtilities.LinkLength(det_OverbuildLinkArray(1))
                det_OverbuildLinkArray(2) = corridorLinks.Add(det_OverbuildArray(2), det_OverbuildArray(3), String.Empty)
                det_OverbuildLinkArray(3) = corridorLinks.Add(det_OverbuildArray(3), det_OverbuildArray(0), String.Empty)
                InsideOverbuildThickness = FDOTSAUtilities.LinkLength(det_OverbuildLinkArray(3))

                Dim det_OverbuildShape As Shape = corridorShapes.Add(det_OverbuildLinkArray, CodesSpecific.Codes.Overbuild.Code)

                OverbuildArea += FDOTSAUtilities.ShapeArea(det_OverbuildShape)

                ' For a non-fixed wedge with the anchor held, the overlay thickness becomes the
                ' depth of the inside bottom below the insertion elevation, less the overlay
                ' thickness passed in and the friction course. A bottom at -0.67 with 0.33 and 0.0
                ' gives 0.34.
                If HoldAnchorElevation AndAlso Not forcedFixedMill Then
                    'Adjust the thickness after the detour
                    ActualOverlayThickness = Math.Abs(millPtArray(3).Elevation) - vOverlayThickness - vFrictionCourseThickness
                End If

                'Report overbuild thicknesses outside the input limits
                vErrorComment = False
                If Math.Round(InsideOverbuildThickness, 3) > Math.Round(MaxOverbuildThickness, 3) Then
                    ErrorComment = ErrorComment & "; Max. Inside Overbuild Thickness Exceeded"
                    vErrorComment = True
                End If

                If Math.Round(InsideOverbuildThickness, 3) < Math.Round(MinOverbuildThickness, 3) Then
                    ErrorComment = ErrorComment & "; Min. Inside Overbuild Thickness Exceeded"
                    vErrorComment = True
                End If

                If Math.Round(OutsideOverbuildThickness, 3) > Math.Round(MaxOverbuildThickness, 3) Then
                    ErrorComment = ErrorComment & "; Max. Outside Overbuild Thickness Exceeded"
                    vErrorComment = True
                End If

                If Math.Round(OutsideOverbuildThickness, 3) < Math.Round(MinOverbuildThickness, 3) Then
                    ErrorComment = ErrorComment & "; Min. Outside Overbuild Thickness Exceeded"
                    vErrorComment = True
                End If
            End If
            '************************ Overbuild logic end********************************************************

            '***********************Define overlay points and shape*******************************************
            Dim OverlayArray(0 To 3) As Point
            Dim OverlayLinkArray(0 To 3) As Link
            ' The overlay is built only when both the entered and the computed thickness are
            ' positive. Otherwise its corner points stay Nothing, which the anchor checks and the
            ' error step below test for. Its corners are 0 inside bottom, 1 inside top, 2 outside
            ' bottom and 3 outside top.
            If vOverlayThickness > 0.0 And ActualOverlayThickness > 0.0 Then
                If OverbuildCondition Then
                    'The overlay sits on top of the overbuild
                    OverlayArray(0) = corridorPoints.Add(det_OverbuildArray(0).Offset, det_OverbuildArray(0).Elevation, String.Empty)
                    ' Placed on the wedge's top corners, so the overlay keeps the wedge's slope;
                    ' its top corners are ActualOverlayThickness higher.
                    OverlayArray(2) = corridorPoints.Add(det_OverbuildArray(1).Offset, det_OverbuildArray(1).Elevation, OverlayPointCodeDefault)
                    OverlayArray(3) = corridorPoints.Add(det_OverbuildArray(1).Offset, det_OverbuildArray(1).Elevation + ActualOverlayThickness, String.Empty)
                    OverlayArray(1) = corridorPoints.Add(det_OverbuildArray(0).Offset, det_OverbuildArray(0).Elevation + ActualOverlayThickness, OverlayPointCodeDefault)

                    OverlayArray(3).IsLoopPoint = True 'Closes Overlay Shape
                    OverlayLinkArray(0) = corridorLinks.Add(OverlayArray(0), OverlayArray(1), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))

                    ' Without a friction course, the overlay top is the finished surface, so its
                    ' top link also receives the Top and SlopeLabel codes. With a friction course,
                    ' those codes go to the friction course top instead.
                    If vFrictionCourseThickness <= 0.0 Then

                        OverlayLinkArray(1) = corridorLinks.Add(OverlayArray(1), OverlayArray(3), FDOTSAUtilities.FormatCodes( _
                            vOverlayLinkCode + "," + CodesSpecific.Codes.Top.Code + "," + CodesSpecific.Codes.SlopeLabel.Code, ","))

                    Else
                        OverlayLinkArray(1) = corridorLinks.Add(OverlayArray(1), OverlayArray(3), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))
                    End If

                    OverlayLinkArray(2) = corridorLinks.Add(OverlayArray(3), OverlayArray(2), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))
                    OverlayLinkArray(3) = corridorLinks.Add(OverlayArray(2), OverlayArray(0), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))

                    Dim OverlayShape As Shape = corridorShapes.Add(OverlayLinkArray, FDOTSAUtilities.FormatCodes(vOverlayShapeCode, ","))

                    OverlayArea += FDOTSAUtilities.ShapeArea(OverlayShape)

                Else
                    'The overlay sits on the bottom of the mill
                    OverlayArray(0) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                    ' Without a wedge, the overlay sits directly on the mill's bottom corners and
                    ' follows the bottom's slope.
                    OverlayArray(1) = corridorPoints.Add(OverlayArray(0).Offset, OverlayArray(0).Elevation + ActualOverlayThickness, OverlayPointCodeDefault)

                    OverlayArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                    OverlayArray(3) = corridorPoints.Add(OverlayArray(2).Offset, OverlayArray(2).Elevation + ActualOverlayThickness, OverlayPointCodeDefault)
                    OverlayArray(3).IsLoopPoint = True
                    OverlayLinkArray(0) = corridorLinks.Add(OverlayArray(0), OverlayArray(1), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))
                    If vFrictionCourseThickness <= 0.0 Then
                        OverlayLinkArray(1) = corridorLinks.Add(OverlayArray(1), OverlayArray(3), FDOTSAUtilities.FormatCodes( _
                            vOverlayLinkCode + "," + CodesSpecific.Codes.Top.Code + "," + CodesSpecific.Codes.SlopeLabel.Code, ","))
                    Else
                        OverlayLinkArray(1) = corridorLinks.Add(OverlayArray(1), OverlayArray(3), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))

                    End If
                    OverlayLinkArray(2) = corridorLinks.Add(OverlayArray(3), OverlayArray(2), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))

                    OverlayLinkArray(3) = corridorLinks.Add(OverlayArray(2), OverlayArray(0), FDOTSAUtilities.FormatCodes(vOverlayLinkCode, ","))

                    Dim OverlayShape As Shape = corridorShapes.Add(OverlayLinkArray, FDOTSAUtilities.FormatCodes(vOverlayShapeCode, ","))

                    OverlayArea += FDOTSAUtilities.ShapeArea(OverlayShape)
                End If

                'High inside point of the overlay
                HighInsidePointOffset = oOrigin.Offset + OverlayArray(1).Offset

                ' Adding the same value on both sides reduces this test to
                ' OverlayArray(1).Elevation > 0: the high point moves to the overlay top only when
                ' it rises above the insertion elevation. An overlay top at 0.05 with origin
                ' 100.00 gives 100.05; at -0.02, 100.00 is kept.
                If OverlayArray(1).Elevation + surfaceElevationAtOrigin > surfaceElevationAtOrigin Then
                    HighInsidePointElevation = oOrigin.Elevation + OverlayArray(1).Elevation
                Else
                    HighInsidePointElevation = oOrigin.Elevation
                End If

                'High outside point of the overlay
                HighOutsidePointOffset = oOrigin.Offset + OverlayArray(3).Offset
                ' The outside test likewise reduces to the overlay top's relative elevation being
                ' positive. If it is not, the outer-edge surface elevation remains the high point.
                If OverlayArray(3).Elevation + outsideEdgePtElevation > outsideEdgePtElevation Then
                    HighOutsidePointElevation = oOrigin.Elevation + OverlayArray(3).Elevation
                Else
                    HighOutsidePointElevation = outsideEdgePtElevation
                End If
                ' FinalSlope, logged after multiplying by flipSlope, is the slope of the overlay's
                ' top link as LinkSlope computes it for this Side. When no overlay is built, it
                ' keeps its incoming value.
                FinalSlope = FDOTSAUtilities.LinkSlope(OverlayLinkArray(1), Side)

            End If

            '***********************Define friction course points and shape*******************************************
            Dim FrictionCourseArray(0 To 3) As Point
            Dim FrictionCourseLinkArray(0 To 3) As Link
            ' The friction course requires an overlay beneath it and sits on the overlay top, with
            ' its own top vFrictionCourseThickness higher. Corners 0 and 2 form the bottom and 1
            ' and 3 the top, matching the overlay's layout.
            If vFrictionCourseThickness > 0.0 AndAlso ActualOverlayThickness > 0.0 AndAlso vOverlayThickness > 0.0 Then

                If vOverlayThickness > 0.0 Then
                    FrictionCourseArray(0) = corridorPoints.Add(OverlayArray(1).Offset, OverlayArray(1).Elevation, String.Empty)
                Else
                    FrictionCourseArray(0) = corridorPoints.Add(millPtArray(3).Offset, millPtArray(3).Elevation, String.Empty)
                End If

                FrictionCourseArray(1) = corridorPoints.Add(FrictionCourseArray(0).Offset, FrictionCourseArray(0).Elevation + vFrictionCourseThickness, String.Empty)

                If vOverlayThickness > 0.0 Then
                    FrictionCourseArray(2) = corridorPoints.Add(OverlayArray(3).Offset, OverlayArray(3).Elevation, String.Empty)
                Else
                    FrictionCourseArray(2) = corridorPoints.Add(millPtArray(2).Offset, millPtArray(2).Elevation, String.Empty)
                End If

                FrictionCourseArray(3) = corridorPoints.Add(FrictionCourseArray(2).Offset, FrictionCourseArray(2).Elevation + vFrictionCourseThickness, String.Empty)
                FrictionCourseArray(3).IsLoopPoint = True

                FrictionCourseLinkArray(0) = corridorLinks.Add(FrictionCourseArray(0), FrictionCourseArray(1), FDOTSAUtilities.FormatCodes(vFrictionCourseLinkCode, ","))
                FrictionCourseLinkArray(1) = corridorLinks.Add(FrictionCourseArray(1), FrictionCourseArray(3), FDOTSAUtilities.FormatCodes( _
                   vFrictionCourseLinkCode + "," + CodesSpecific.Codes.Top.Code + "," + CodesSpecific.Codes.SlopeLabel.Code, ","))

                FrictionCourseLinkArray(2) = corridorLinks.Add(FrictionCourseArray(3), FrictionCourseArray(2), FDOTSAUtilities.FormatCodes(vFrictionCourseLinkCode, ","))
                FrictionCourseLinkArray(3) = corridorLinks.Add(FrictionCourseArray(2), FrictionCourseArray(0), FDOTSAUtilities.FormatCodes(vFrictionCourseLinkCode, ","))

                Dim FrictionCourseShape As Shape = corridorShapes.Add(FrictionCourseLinkArray, FDOTSAUtilities.FormatCodes(vFrictionCourseShapeCode, ","))

                FrictionCourseArea += FDOTSAUtilities.ShapeArea(FrictionCourseShape)

                'High points of the friction course
                HighOutsidePointOffset = oOrigin.Offset + FrictionCourseArray(3).Offset
                HighInsidePointOffset = oOrigin.Offset + FrictionCourseArray(1).Offset

                ' The inside high point moves to the friction course top only when that top lies
                ' above the current value.
                If FrictionCourseArray(1).Elevation + oOrigin.Elevation > HighInsidePointElevation Then
                    HighInsidePointElevation = oOrigin.Elevation + FrictionCourseArray(1).Elevation
                End If
                HighInsidePointOffset = oOrigin.Offset + FrictionCourseArray(1).Offset
                If FrictionCourseArray(3).Elevation + outsideEdgePtElevation > HighOutsidePointElevation Then
                    HighOutsidePointElevation = oOrigin.Elevation + FrictionCourseArray(3).Elevation
                End If

            End If

            ' Final side depths are the drop from each top corner to its bottom corner: a top at
            ' -0.10 and a bottom at -0.43 give 0.33. These values replace the link lengths
            ' measured earlier.
            InsideMillDepth = millPtArray(0).Elevation - millPtArray(3).Elevation
            OutsideMillDepth = millPtArray(1).Elevation - millPtArray(2).Elevation
            ' A computed overlay of zero or less, or one thinner than the minimum, adds a warning;
            ' like every message, this triggers the error geometry below.
            If ActualOverlayThickness <= 0.0 Or ActualOverlayThickness < vMinOverlayThickness Then ErrorComment &= "WARNING: No solution found - Calculated overlay < mininum overlay of: " & vMinOverlayThickness.ToString

            ' With the anchor held, any layer top above the insertion elevation (a relative
            ' elevation above 0) means the hold could not be met. The Nothing checks skip layers
            ' that were not built.
            If HoldAnchorElevation Then
                If Not det_OverbuildArray(0) Is Nothing Then
                    If det_OverbuildArray(0).Elevation > 0 Then
                        ErrorComment &= "WARNING: Insertion point elevation could not be held - Top of overbuild is above insertion elevation"
                    End If
                End If

                If Not OverlayArray(1) Is Nothing Then
                    If OverlayArray(1).Elevation > 0 Then
                        ErrorComment &= "WARNING: Insertion point elevation could not be held - Top of overlay is above insertion elevation"
                    End If
                End If

                If Not FrictionCourseArray(1) Is Nothing Then
                    If FrictionCourseArray(1).Elevation > 0 Then
                        ErrorComment &= "WARNING: Insertion point elevation could not be held - Top of friction course is above insertion elevation"
                    End If
                End If
            End If

            ' Passes the thickness actually built back to the caller's vOverlayThickness through
            ' ByRef.
            vOverlayThickness = ActualOverlayThickness

            'Error condition: replace the geometry with an error link
            If Not ErrorComment = "" Then

                ' The overlay corners are read before RemovePointsLinksShapes runs, because the
                ' error link is drawn between them; with no overlay built, the mill's top corners.
                Dim topPoint = If(OverlayArray(1), millPtArray(0)).Elevation
                Dim topOffset = If(OverlayArray(1), millPtArray(0)).Offset
                Dim bottomPoint = If(OverlayArray(3), millPtArray(1)).Elevation
                Dim bottomOffset = If(OverlayArray(3), millPtArray(1)).Offset

                FDOTSAUtilities.RemovePointsLinksShapes(corridorPoints, corridorLinks, corridorShapes)

                'Add error links to show on screen
                Dim vNewPointErrorArray(0 To 1) As Point
                vNewPointErrorArray(0) = corridorPoints.Add(topOffset, topPoint, "Mill and Overlay Error")
                vNewPointErrorArray(1) = corridorPoints.Add(bottomOffset, bottomPoint, "Mill and Overlay Error")
                ' Both error points and the link carry the literal code Mill and Overlay Error,
                ' the same code DrawImplement uses for its depth-limit error link.
                Dim vErrorLinkCode As Link = corridorLinks.Add(vNewPointErrorArray, "Mill and Overlay Error")

                ' The reported quantities are zeroed, so the log row for this station shows zeros
                ' next to the warning text.
                InsideMillDepth = 0.0
                OutsideMillDepth = 0.0
                InsideOverbuildThickness = 0.0
                OutsideOverbuildThickness = 0.0
                ActualOverlayThickness = 0.0
                MillArea = 0.0
                OverbuildArea = 0.0
                OverlayArea = 0.0
                FrictionCourseArea = 0.0

            End If

        Catch ex As Exception
            ' The message is appended, so any warnings gathered earlier stay in the log row.
            ErrorComment &= "WARNING: Shapes could not be built"
        End Try
    End Sub

    ''' <summary>
    ''' Counts the non-null links with positive length. When there are more than two, it adds a new
    ''' link between the same two points for each of them, with linkCode, and builds a shape from
    ''' those new links with shapeCode. The original links remain in the collection. It returns
    ''' Nothing when two or fewer links qualify or when anything throws.
    ''' </summary>
    Private Shared Function AddMillShape(ByRef linkArray() As Link, _
                                  ByRef linkCode As String, _
                                  ByRef shapeCode As String, _
                                  ByRef corrLinks As LinkCollection, _
                                  ByRef corrShapes As ShapeCollection) As Shape

        Dim numberOfLinks As Integer = 0
        Dim shapeArea As Double = 0.0
        Dim shapeCoords As Shape = Nothing

        Try
            'Calculate the number of non-zero length links
            For Each link As Link In linkArray
                If Not link Is Nothing Then
                    If FDOTSAUtilities.LinkLength(link) > 0.0 Then
                        numberOfLinks += 1
                    End If
                End If
            Next

            ' Define an array to contain the subset of links with non-zero length
            Dim nonZeroLinArr(numberOfLinks - 1) As Link
            Dim index As Integer = 0

            If numberOfLinks > 2 Then 'Only create a shape with more than two links

                'Create the links for the shape
                For Each link As Link In linkArray
                    If Not link Is Nothing Then
                        If FDOTSAUtilities.LinkLength(link) > 0.0 Then
                            ' The copies take linkCode even when the original link carried the
                            ' existing ground code.
                            nonZeroLinArr(index) = corrLinks.Add(link.Points(0), link.Points(1), FDOTSAUtilities.FormatCodes(linkCode, ","))
                            index += 1
                        End If
                    End If
                Next
                'Build the shape from the non-zero length links
                shapeCoords = corrShapes.Add(nonZeroLinArr, FDOTSAUtilities.FormatCodes(shapeCode, ","))
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return shapeCoords
    End Function

    ''' <summary>
    ''' Resolves the log file path, makes sure its folder exists, reads the assembly name and passes
    ''' everything to WriteLogFile. A bad path or an uncreatable folder is recorded against the
    ''' corridor and stops the write.
    ''' </summary>
    Private Sub PrepareLogOutput(ByVal corrstate As Autodesk.Civil.Runtime.CorridorState, ByVal geometryLogfilename As String, ByVal geometryLog As Autodesk.Civil.Runtime.ParamStringCollection, ByVal alignmentName As String, ByVal showLogFile As Boolean)

        Dim lFullString As String = geometryLogfilename
        Dim lDwgFileName As String = AcadApp.DocumentManager.MdiActiveDocument.Name
        Dim vInfo As New IO.FileInfo(lDwgFileName)
        lDwgFileName = vInfo.DirectoryName
        Dim lCorridorName As String = corrstate.CurrentCorridorName
        ' Appended before .csv so that each region gets its own log, for example -100-2500 for a
        ' region from 100 to 2500, using the stations' default ToString format.
        Dim lStartEndStations As String = "-" & corrstate.CurrentRegionStartStation.ToString & "-" & corrstate.CurrentRegionEndStation.ToString
        Dim dirBuildup As String = lDwgFileName + "\"

        ' A leading .\ is resolved against the drawing's folder, which is taken from the document
        ' name; a path without .\ is used as entered.
        If (geometryLogfilename.Contains(".\")) Then geometryLogfilename = geometryLogfilename.Replace(".\", dirBuildup)

        If (geometryLogfilename.ToLower.Contains("@corr")) Then geometryLogfilename = geometryLogfilename.Replace("@corr", lCorridorName)

        ' Only @sa is replaced, so the underscore stays. For example @sa_GeometryLog.csv becomes
        ' FenteRen_GeometryLog.csv.
        If (geometryLogfilename.ToLower.Contains("@sa_")) Then geometryLogfilename = geometryLogfilename.Replace("@sa", Me.GetType.Name)

        ' With the default name, a corridor named Main and a region from 100 to 2500, this yields
        ' <drawing folder>\Main\FenteRen_GeometryLog-100-2500.csv.
        geometryLogfilename = geometryLogfilename.Replace(".csv", lStartEndStations + ".csv")

        ' Check to make sure the geometry log file name is legal
        Dim thisFile As IO.FileInfo
        ' Constructing a FileInfo throws for a malformed path, so this acts as a syntax check
        ' before anything is created on disk.
        Try
            ' Does this filename parse OK?
            thisFile = New System.IO.FileInfo(geometryLogfilename)
        Catch ex As Exception
            FDOTSAUtilities.RecordError(corrstate, CType(&H80040001, CorridorError), " Geometry log filename not legal : " + geometryLogfilename + " : " + ex.Message, "FenteRen")
            Exit Sub
        End Try

        ' Does the directory that contains this file exist?
        dirBuildup = thisFile.DirectoryName
        Dim thisDirectory As New IO.DirectoryInfo(dirBuildup)
        ' A missing folder, such as the one named after the corridor, is created before writing.
        If Not thisDirectory.Exists Then
            ' Directory doesn't exist, create it!
            Try
                IO.Directory.CreateDirectory(dirBuildup)
            Catch ex As Exception
                FDOTSAUtilities.RecordError(corrstate, CType(&H80040001, CorridorError), " Unable to create Geometry output folder " + dirBuildup + ": " + ex.Message, "FenteRen")
                Exit Sub
            End Try
        End If

        Dim assemblyName As String
        ' The transaction only reads the assembly's name and is disposed without a commit.
        Using tr As Transaction = AcadApp.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
            Dim corr_assembly As Assembly = tr.GetObject(corrstate.CurrentAssemblyId, OpenMode.ForRead)
            assemblyName = corr_assembly.Name
        End Using
        WriteLogFile(geometryLogfilename, geometryLog, corrstate.CurrentCorridorName, alignmentName, assemblyName, showLogFile)
    End Sub

    ''' <summary>
    ''' Overwrites the file with three header rows and one line per stored row, then optionally
    ''' opens it with the shell's default program, if it is a .csv. Failures are shown in a message
    ''' box, not thrown.
    ''' </summary>
    Private Sub WriteLogFile(ByVal logFilename As String, ByVal entries As ParamStringCollection, ByVal corridorName As String, ByVal alignmentName As String, ByVal assemblyName As String, ByVal showLogFile As Boolean)

        Try
            ' A StreamWriter opened with just a path overwrites an existing file, so every write
            ' replaces the whole log with all rows currently stored.
            Dim thisWriter As New IO.StreamWriter(logFilename)
            ' Three identification lines come before the column headers.
            thisWriter.WriteLine("Corridor Name: " & corridorName)
            thisWriter.WriteLine("Baseline Alignment: " & alignmentName)
            thisWriter.WriteLine("Assembly Name: " & assemblyName)
            ' The three header lines stack into one label per column and must stay in the order of
            ' the row value built in DrawImplement.
            thisWriter.WriteLine(" , , , ,Inside,Inside,Outside, ,Outside, , , ,Inside,Outside,Friction,Inside,Outside, , , , ,Friction, ")
            thisWriter.WriteLine(" , , ,Inside,Sample,Hi,Sample,Outside,Hi,Sampled,Desired,Final,Mill,Mill,Course,Overbuild,Overbuild,Overlay,Mil,Overbuild,Overlay,Course, ")
            thisWriter.WriteLine("Side,Station,Offset,Elevation,Offset,Elevation,Offset,Offset,Elevation,Slope,Slope,Slope,Depth,Depth,Thickness,Depth,Depth,Thickness, Area,OArea,Area,Area,Comments")
            ' Every value in the global string collection is written, in the collection's own
            ' order.
            For listIndex As Integer = 0 To entries.Count - 1
                thisWriter.WriteLine(entries(listIndex).Value)
            Next
            thisWriter.Close()

            ' Process.Start with UseShellExecute opens the file in whatever program the system
            ' associates with .csv.
            If showLogFile AndAlso IO.Path.GetExtension(logFilename).ToLower = ".csv" Then
                Dim theFile As New ProcessStartInfo
                With theFile
                    .FileName = logFilename
                    .UseShellExecute = True
                End With
                Process.Start(theFile)
            End If
        Catch ex As Exception
            MsgBox("Could not write to log file: " & logFilename & ", " & ex.Message)
        End Try

    End Sub
End Class
