' Builds one corridor link from the subassembly origin out to a computed end point, then tags that
' end point with point codes and the link with surface codes. GetLogicalNamesImplement and
' GetInputParametersImplement declare the two targets and the default inputs. DrawImplement reads
' those inputs back, falling back to the constants whenever a read throws. It then resolves the
' end offset from the fixed value or an offset target, and the elevation from a slope, alignment
' superelevation or an elevation target, before adding the points and link to corridorState.
' Outside Layout mode it overwrites the outputs declared by GetOutputParametersImplement with real
' values, and it finally re-adds Offset and Slope so they describe the geometry actually drawn.
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Public Class PELTELINLinkOffsetAndSlope
    Inherits PELTELINSubAssemblyUtilities.SATemplate
    Const OffsetDef As Double = 10.0
    Const SlopeTypeDef As Integer = 1
    Const SlopeDef As Integer = 0
    Const PointCodesDef As String = "P2"
    Const SurfaceCodesDef As String = "Top,Datum"
    Const OmitLink As Integer = 0
    ''' <summary>
    ''' Values 0 to 3 make DrawImplement read a lane or shoulder cross slope from the alignment; 4,
    ''' the default, falls outside every Select Case and so keeps the Slope input unchanged.
    ''' </summary>
    Const UseSuperelevationSlopeDef As Integer = 4

    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamLong As ParamLong

        ' These logical names are looked up by the same strings in ParamsOffsetTarget and
        ' ParamsElevationTarget inside DrawImplement, sharing the names of the double inputs
        ' "Offset" and "Slope" declared below.
        ParamLong = ParamsLong.Add("Offset", ParamLogicalNameType.OffsetTarget)
        ParamLong.DisplayName = "3390"
        ParamLong = ParamsLong.Add("Slope", ParamLogicalNameType.ElevationTarget)
        ParamLong.DisplayName = "3391"
    End Sub
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsString As ParamStringCollection = corridorState.ParamsString

        ParamsDouble.Add("Offset", OffsetDef)
        ' On the newer-version path the slope is used directly as rise per unit of horizontal
        ' distance, so the default 0 yields a level link.
        ParamsDouble.Add("Slope", SlopeDef)
        ParamsString.Add("PointCodes", PointCodesDef)
        ParamsString.Add("SurfaceCodes", SurfaceCodesDef)
        ParamsLong.Add("OmitLink", OmitLink)
        ParamsLong.Add("UseSuperelevationSlope", UseSuperelevationSlopeDef)
    End Sub

    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)

        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim Param As IParam
        ' The outputs are declared with placeholder values; DrawImplement adds the same four names
        ' again with the computed origin and end values.
        Param = ParamsDouble.Add("Begin Offset", 0.0)
        Param.DisplayName = "3380"
        If Param IsNot Nothing Then Param.Access = ParamAccessType.Output

        Param = ParamsDouble.Add("Begin Elevation", 0.0)
        Param.DisplayName = "3381"
        If Param IsNot Nothing Then Param.Access = ParamAccessType.Output

        Param = ParamsDouble.Add("End Offset", OffsetDef)
        Param.DisplayName = "3382"
        If Param IsNot Nothing Then Param.Access = ParamAccessType.Output

        Param = ParamsDouble.Add("End Elevation", 0.0)
        Param.DisplayName = "3383"
        If Param IsNot Nothing Then Param.Access = ParamAccessType.Output

    End Sub

    ''' <summary>
    ''' Order matters here: inputs are read first, then legacy slope conversion, then the target
    ''' lookups, then the superelevation override, and only then the offset and elevation that feed
    ''' the points, outputs and codes.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        Dim ParamsOffsetTarget As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        Dim ParamsElevationTarget As ParamElevationTargetCollection = corridorState.ParamsElevationTarget
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamsString As ParamStringCollection = corridorState.ParamsString
        Dim OffsetOrig, SlopeOrig As Double
        Dim PointCodes, SurfaceCodes As String
        Dim OmitLink, UseSuperelevationSlope As Long
        ' Each read is wrapped separately, so a missing or unreadable parameter falls back to its
        ' own default without affecting the others.
        Try
            OffsetOrig = ParamsDouble.Value("Offset")
        Catch
            OffsetOrig = OffsetDef
        End Try
        Try
            SlopeOrig = ParamsDouble.Value("Slope")
        Catch
            SlopeOrig = SlopeDef
        End Try
        Try
            PointCodes = ParamsString.Value("PointCodes")
        Catch
            PointCodes = PointCodesDef
        End Try
        Try
            SurfaceCodes = ParamsString.Value("SurfaceCodes")
        Catch
            SurfaceCodes = SurfaceCodesDef
        End Try
        Try
            OmitLink = ParamsLong.Value("OmitLink")
        Catch
            OmitLink = 0
        End Try
        Try
            UseSuperelevationSlope = ParamsLong.Value("UseSuperelevationSlope")
        Catch
            UseSuperelevationSlope = 4
        End Try


        Dim Version As String = PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetVersion(corridorState)
        ' For an empty or R2005/R2006 version, the slope is reinterpreted by SlopeType: type 1
        ' treats it as a percent (2 becomes 0.02), any other type as a run-per-rise ratio that is
        ' inverted (4 becomes 0.25).
        If Version = "" Or Version = "R2005" Or Version = "R2006" Then
            Dim SlopeType As Long
            Try
                SlopeType = ParamsLong.Value("SlopeType")
            Catch
                SlopeType = 1
            End Try
            If SlopeType = 1 Then
                SlopeOrig = SlopeOrig / 100.0
            Else
                SlopeOrig = 1.0 / SlopeOrig
            End If
        End If

        ' Both flags stay True unless the matching target lookup succeeds; in Layout mode the
        ' targets are never read, so the fixed inputs always drive the layout geometry.
        Dim UseOffsetInputs As Boolean = True
        Dim UseSlopeInputs As Boolean = True

        Dim OffsetInput As WidthOffsetTarget = Nothing
        Dim SlopeInput As SlopeElevationTarget = Nothing
        Dim tm As TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager
        If corridorState.Mode <> CorridorMode.Layout Then
            Try
                ' A lookup that throws, for example when no target is assigned, leaves its flag
                ' True and its input Nothing.
                SlopeInput = ParamsElevationTarget.Value("Slope")
                UseSlopeInputs = False
            Catch
            End Try
            Try
                OffsetInput = ParamsOffsetTarget.Value("Offset")
                UseOffsetInputs = False
            Catch
            End Try
        End If

        Dim NewPoints(1) As Point
        Dim NewLink As Link = Nothing
        Dim Points As PointCollection = corridorState.Points
        Dim Links As LinkCollection = corridorState.Links
        Dim BeginPoint As New PointInMem
        Dim AlignID As ObjectId
        ' AlignID and BeginPoint come from this call; BeginPoint's Offset and Elevation are
        ' subtracted below to make the new points relative to the subassembly origin.
        Call PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, AlignID, BeginPoint)
        Dim BaseOffset As Double = OffsetOrig
        ' The sign of AdjustedOffset also picks left (negative) or right superelevation segments
        ' in the block below.
        Dim AdjustedOffset As Double = PELTELINSubAssemblyUtilities.FDOTSAUtilities.AdjustOffset(corridorState, BaseOffset)
        Dim Version2 As Integer = PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetVersionInt(corridorState)
        Dim Alignment As Alignment = Nothing
        ' The superelevation override runs only from version 2009 on, outside Layout mode, and
        ' when the option is 0 to 3; any exception in the lookup leaves SlopeOrig as already
        ' computed.
        If Version2 >= 2009 AndAlso corridorState.Mode <> CorridorMode.Layout AndAlso UseSuperelevationSlope <> 4 Then
            Try
                Alignment = tm.GetObject(AlignID, OpenMode.ForRead, False)
                If AdjustedOffset < 0 Then
                    Select Case UseSuperelevationSlope
                        Case 0
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.LeftOutLaneCrossSlope, True)
                        Case 1
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.LeftInLaneCrossSlope, True)
                        Case 2
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.LeftOutShoulderCrossSlope, True)
                        Case 3
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.LeftInShoulderCrossSlope, True)
                    End Select
                Else
                    Select Case UseSuperelevationSlope
                        Case 0
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.RightOutLaneCrossSlope, True)
                        Case 1
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.RightInLaneCrossSlope, True)
                        Case 2
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.RightOutShoulderCrossSlope, True)
                        Case 3
                            SlopeOrig = Alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, Autodesk.Civil.SuperelevationCrossSegmentType.RightInShoulderCrossSlope, True)
                    End Select
                End If
            Catch
            End Try
        End If

        Dim Alignment2 As Alignment = Nothing
        Dim LinkOffset As Double
        Dim TargetX, TargetY As Double
        Dim LinkElevation As Double
        If UseOffsetInputs = True Then
            LinkOffset = AdjustedOffset
        Else
            ' When the offset target cannot be resolved, a warning is recorded and the fixed
            ' adjusted offset is used instead, so a link is still drawn.
            If Not PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(AlignID, corridorState.CurrentStation, OffsetInput, LinkOffset, TargetX, TargetY) Then
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Offset", "LinkOffsetAndSlope")
                LinkOffset = AdjustedOffset
            End If
        End If

        If UseSlopeInputs = True Then
            ' Elevation is horizontal distance times slope regardless of direction: with
            ' LinkOffset -10, origin offset 0 and slope -0.02, the rise is 10 * -0.02 = -0.2.
            LinkElevation = Math.Abs(LinkOffset - BeginPoint.Offset) * SlopeOrig
        Else
            Try
                ' The elevation target yields an absolute elevation, so the origin elevation is
                ' subtracted to give the rise relative to the origin; on failure it falls back to
                ' the slope calculation.
                LinkElevation = SlopeInput.GetElevation(AlignID, corridorState.CurrentStation) - BeginPoint.Elevation
            Catch
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Slope", "LinkOffsetAndSlope")
                LinkElevation = Math.Abs(LinkOffset - BeginPoint.Offset) * SlopeOrig
            End Try
        End If

        ' Split does not trim entries, so spaces around commas stay part of each code.
        Dim Codes() As String = Split(PointCodes, ",")
        Dim SurfCodes() As String = Split(SurfaceCodes, ",")
        ' With OmitLink nonzero both points are still added, but NewLink stays Nothing; the
        ' surface-code loop below is guarded by the same test for that reason.
        If OmitLink = 0 Then
            NewPoints(0) = Points.Add(0.0#, 0.0#)
            ' The end point sits at the offset and rise relative to the origin point added at (0,
            ' 0).
            NewPoints(1) = Points.Add(LinkOffset - BeginPoint.Offset, LinkElevation)
            NewLink = Links.Add(NewPoints)
        Else
            NewPoints(0) = Points.Add(0.0#, 0.0#)
            NewPoints(1) = Points.Add(LinkOffset - BeginPoint.Offset, LinkElevation)
        End If

        ' Outputs are reported in absolute terms: End Offset is LinkOffset itself and End
        ' Elevation adds the origin elevation back to the relative rise.
        If corridorState.Mode <> CorridorMode.Layout Then
            Dim Param As IParam
            Try
                Param = ParamsDouble.Add("Begin Offset", BeginPoint.Offset)
                Param.DisplayName = "3380"
                Param.Access = ParamAccessType.Output
            Catch
            End Try
            Try
                Param = ParamsDouble.Add("Begin Elevation", BeginPoint.Elevation)
                Param.DisplayName = "3381"
                Param.Access = ParamAccessType.Output
            Catch
            End Try
            Try
                Param = ParamsDouble.Add("End Offset", LinkOffset)
                Param.DisplayName = "3382"
                Param.Access = ParamAccessType.Output
            Catch
            End Try
            Try
                Param = ParamsDouble.Add("End Elevation", LinkElevation + BeginPoint.Elevation)
                Param.DisplayName = "3383"
                Param.Access = ParamAccessType.Output
            Catch
            End Try
        End If

        ' Each code is added in its own Try, so one rejected code does not stop the remaining
        ' ones.
        For i As Integer = 0 To UBound(Codes)
            Try
                NewPoints(1).Codes.Add(Codes(i))
            Catch
            End Try
        Next
        If OmitLink = 0 Then
            For i As Integer = 0 To UBound(SurfCodes)
                Try
                    NewLink.Codes.Add(SurfCodes(i))
                Catch
                End Try
            Next
        End If

        ' Writing Offset and Slope back from the drawn end point keeps the inputs consistent with
        ' the geometry, e.g. an end point at (-10, -0.2) stores Slope -0.2 / 10 = -0.02.
        ParamsDouble.Add("Offset", NewPoints(1).Offset)

        ' A zero offset would divide by zero, so the slope is stored as 0 in that case.
        If 0.0 = NewPoints(1).Offset Then
            ParamsDouble.Add("Slope", 0.0)
        Else
            ParamsDouble.Add("Slope", NewPoints(1).Elevation / Math.Abs(NewPoints(1).Offset))
        End If
        ParamsString.Add("PointCodes", PointCodes)
        ParamsString.Add("SurfaceCodes", SurfaceCodes)
        ParamsLong.Add("OmitLink", OmitLink)
    End Sub
End Class
