' Defines a corridor subassembly that draws a driveway slab as a closed four-point shape, running
' from the attachment point at (0, 0) out to a tie point on a target surface. Logical names and
' input parameters are registered first so the corridor can supply a tiedown surface, an optional
' trigger offset target, slab thickness, slope and side. Drawing reads those values and uses the
' class constants whenever a read throws. It then finds the tie point by intersecting the surface
' at the given slope. During default-target computation no surface intersection is done, and a
' fixed six-unit slab is drawn instead.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities

Public Class BelteVexSlab3
Inherits SATemplate
    ''' <summary>
    ''' Side 0 gives a positive offset sign in DrawImplement; any other value flips it to negative.
    ''' </summary>
    Const SideDefault As Integer = 0
    Const DrivewayThicknessDefault As Double = 0.5
    Const DrivewayPad3LengthDefault As Double = 6.0
    ''' <summary>
    ''' A slope of -0.04 drops 0.04 in elevation for each unit of offset.
    ''' </summary>
    Const DrivewayPad3SlopeDefault As Double = -0.04
    Dim CodeLinkDatumDefault As String = CodesSpecific.Codes.Datum.Code

    ''' <summary>
    ''' Each override calls the base implementation first, then adds its own entries.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        With corridorState.ParamsLong
            ' These names must match the ones DrawImplement reads back: Slab3Trigger as an offset
            ' target and DrivewayTiedown as a surface.
            Dim longName As ParamLong = .Add("Slab3Trigger", ParamLogicalNameType.OffsetTarget)
            longName.DisplayName = "Trigger Slab 3 To Draw"
            longName = .Add("DrivewayTiedown", ParamLogicalNameType.Surface)
            longName.DisplayName = "Driveway Tiedown"
        End With
    End Sub
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        With corridorState.ParamsDouble
            .Add("DrivewayThickness", DrivewayThicknessDefault)
            .Add("DrivewayPad3Length", DrivewayPad3LengthDefault)
            .Add("DrivewayPad3Slope", DrivewayPad3SlopeDefault)
        End With
        With corridorState.ParamsLong
            ' Side is stored as a long; only the value 0 selects the positive direction.
            .Add("Side", SideDefault)
        End With
        With corridorState.ParamsString
        End With
    End Sub

    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        With corridorState
            With .ParamsDouble
            End With
            With .ParamsLong
            End With
            With .ParamsString
            End With
            With .Points
            End With
            With .Links
            End With
            With .Shapes
            End With
            With .ParamsOffsetTarget
            End With
            With .ParamsElevationTarget
            End With
            With .ParamsSurface
            End With
        End With

        Dim Side As Integer
        Dim SideSignMod As Integer
        ' Each parameter read is wrapped so that a missing or unreadable value falls back to its
        ' constant rather than aborting the draw.
        Try
            Side = corridorState.ParamsLong("Side").Value
        Catch ex As Exception
            Side = SideDefault
        End Try
        If Side = 0 Then
            SideSignMod = 1
        Else
            SideSignMod = -1
        End If

        Dim DrivewayThickness As Double
        Try
            DrivewayThickness = corridorState.ParamsDouble("DrivewayThickness").Value
        Catch ex As Exception
            DrivewayThickness = DrivewayThicknessDefault
        End Try
        Dim DrivewayPad3Slope As Double
        Try
            DrivewayPad3Slope = corridorState.ParamsDouble("DrivewayPad3Slope").Value
        Catch ex As Exception
            DrivewayPad3Slope = DrivewayPad3SlopeDefault
        End Try


        ' This read supplies the slab depth for both drawing branches; each bottom point sits
        ' exactly this far below its top point.
        Dim DrivewayThicknessLocal As Double
        Try
            DrivewayThicknessLocal = corridorState.ParamsDouble("DrivewayThickness").Value
        Catch ex As Exception
            DrivewayThicknessLocal = DrivewayThicknessDefault
        End Try

        Dim SourceAlignment As Alignment = Nothing
        Dim SourceAlignmentID As ObjectId
        Dim SourceStationOffset As New PointInMem
        ' Fills the alignment ID and the origin's station, offset and elevation; the tie point is
        ' later converted to coordinates relative to this origin.
        FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, SourceAlignmentID, SourceStationOffset)

        Dim SoulderTop As IPoint = Nothing
        Dim SlabBottomOffset As Double
        Dim SlabBottomElevation As Double

        ' Outside default-target computation the tiedown surface is required, so if it cannot be
        ' read the method exits and nothing is drawn.
        If corridorState.Mode <> CorridorMode.CorridorModeComputeDefaultTargets Then
            Dim TargetSurfaceID As ObjectId
            Try
                TargetSurfaceID = corridorState.ParamsSurface("DrivewayTiedown").Value
            Catch ex As Exception
                Exit Sub
            End Try
            Try
                ' The first intersection uses the slope as given. If that throws, it is retried
                ' with the sign flipped, so a tie point can still be found when the first
                ' direction fails.
                Try
                    SoulderTop = corridorState.IntersectSurface(TargetSurfaceID, SourceAlignmentID, SourceStationOffset, Not Side = 1, DrivewayPad3Slope)
                Catch ex As Exception
                    SoulderTop = corridorState.IntersectSurface(TargetSurfaceID, SourceAlignmentID, SourceStationOffset, Not Side = 1, -DrivewayPad3Slope)
                End Try
                ' Example: origin at offset 10, elevation 100 and tie point at offset 16,
                ' elevation 99.76 give a bottom offset of 6 and a bottom elevation of -0.24.
                SlabBottomOffset = SoulderTop.Offset - SourceStationOffset.Offset
                SlabBottomElevation = SoulderTop.Elevation - SourceStationOffset.Elevation
            Catch ex As Exception
                ' A failure in either intersection, or in reading the tie point, records a
                ' corridor error and exits without drawing.
                FDOTSAUtilities.RecordError(corridorState, CorridorError.UnsupportedOptions, "Unable to find tie point for Driveway Slab 3", "DrivewaySlab3")
                Exit Sub
            End Try
        Else
            SlabBottomOffset = 5 * SideSignMod 'On target computation, use default values assuming the subassembly is connected to a shoulder
            DrivewayPad3Slope = -DrivewayPad3Slope
            SlabBottomElevation = 1.0 * DrivewayPad3Slope
        End If

        'Draw 
        Dim DrivewayPoints(4) As Point
        Dim DrivewayLinks(3) As Link
        Dim SlabPavement As Autodesk.Civil.DatabaseServices.Shape

        ' Default-target mode draws fixed geometry: six units out on the chosen side, dropping
        ' 0.24 (a 4 percent grade), with the bottom edge moved down by the thickness.
        If corridorState.Mode = CorridorMode.CorridorModeComputeDefaultTargets Then
            DrivewayPoints(0) = corridorState.Points.Add(0.0, 0.0, "Top")
            DrivewayPoints(1) = corridorState.Points.Add(6 * SideSignMod, -0.24, "Top")
            DrivewayPoints(2) = corridorState.Points.Add(6 * SideSignMod, -0.24 - DrivewayThicknessLocal, "Datum")
            DrivewayPoints(3) = corridorState.Points.Add(0.0, 0.0 - DrivewayThicknessLocal, "Datum")

            ' Points run top-inner, top-outer, bottom-outer, bottom-inner, so the four links close
            ' a ring for the shape. Only the top link carries the slope label code, built from a
            ' comma-separated list.
            DrivewayLinks(0) = corridorState.Links.Add(DrivewayPoints(0), DrivewayPoints(1), FDOTSAUtilities.FormatCodes("Top, DrivewaySlopeLabel", ","))
            DrivewayLinks(1) = corridorState.Links.Add(DrivewayPoints(1), DrivewayPoints(2), "Datum")
            DrivewayLinks(2) = corridorState.Links.Add(DrivewayPoints(2), DrivewayPoints(3), "Datum")
            DrivewayLinks(3) = corridorState.Links.Add(DrivewayPoints(3), DrivewayPoints(0), "Datum")

            SlabPavement = corridorState.Shapes.Add(DrivewayLinks, "Driveway")
        Else
            Dim SlashSlopeDistance As Double
            Dim SlopeSlopeDistance As Double
            Dim SlabFinishSlope As Double

            Dim Slab3Trigger As WidthOffsetTarget = Nothing
            Try
                ' If a trigger target is assigned and the offset calculation to it returns False,
                ' the method exits without drawing. A missing trigger, or one that throws, is
                ' ignored and the slab is still drawn.
                Slab3Trigger = corridorState.ParamsOffsetTarget("Slab3Trigger").Value
                If Slab3Trigger IsNot Nothing Then
                    If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(SourceAlignmentID, SourceStationOffset.Station, Slab3Trigger, Side, SlashSlopeDistance, SlopeSlopeDistance, SlabFinishSlope) Then
                        SlashSlopeDistance = SlashSlopeDistance
                    Else
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
            End Try

            DrivewayPoints(0) = corridorState.Points.Add(0.0, 0.0, "Top")
            ' The top-outer point is the tie point relative to the origin. With thickness 0.5 and
            ' the example above, the points are (0, 0), (6, -0.24), (6, -0.74) and (0, -0.5).
            DrivewayPoints(1) = corridorState.Points.Add(SlabBottomOffset, SlabBottomElevation, "Top")
            DrivewayPoints(2) = corridorState.Points.Add(SlabBottomOffset, SlabBottomElevation - DrivewayThicknessLocal, "Datum")
            DrivewayPoints(3) = corridorState.Points.Add(0.0, 0.0 - DrivewayThicknessLocal, "Datum")

            DrivewayLinks(0) = corridorState.Links.Add(DrivewayPoints(0), DrivewayPoints(1), FDOTSAUtilities.FormatCodes("Top, DrivewaySlopeLabel", ","))
            DrivewayLinks(1) = corridorState.Links.Add(DrivewayPoints(1), DrivewayPoints(2), "Datum")
            DrivewayLinks(2) = corridorState.Links.Add(DrivewayPoints(2), DrivewayPoints(3), "Datum")
            DrivewayLinks(3) = corridorState.Links.Add(DrivewayPoints(3), DrivewayPoints(0), "Datum")

            ' The same closed link ring as in the default branch becomes one shape coded Driveway.
            SlabPavement = corridorState.Shapes.Add(DrivewayLinks, "Driveway")
        End If
    End Sub

End Class
