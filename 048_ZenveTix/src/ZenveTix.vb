' Builds one corridor cross-section piece made of four closed shapes: a roadway block, a slab, a
' coping with a downward key, and a barrier, each drawn from coded points and links.
' GetInputParametersImplement registers three integer, three double and twelve code-string
' parameters. DrawImplement reads them back under the same keys and uses the class constants
' whenever a read throws. It then lays out points 0 to 16 in one of two layouts chosen by
' InsertionLocation, and joins them into link loops that each close on their starting point. Side
' mirrors either layout by flipping the sign of every horizontal offset.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities

''' <summary>
''' The keys registered in GetInputParametersImplement must match the keys DrawImplement reads.
''' Every read is wrapped in Try/Catch, so a mismatched key silently falls back to the default.
''' </summary>
Public Class ZenveTix
    Inherits SATemplate

    ''' <summary>
    ''' DrawImplement only tests InsertionLocation and BarrierHeight for zero versus nonzero. The
    ''' default 1 therefore selects the layout with the roadway point at the origin, and the larger
    ''' barrier dimensions.
    ''' </summary>
    Const SideDefault As Integer = 0
    Const InsertionLocationDefault As Integer = 1
    Const BarrierHeightIndexDefault As Integer = 1

    ''' <summary>
    ''' Values are in feet: KeyDepthDefault is 13.25 in and WallCopingClearanceDefault is 0.5 in.
    ''' Besides serving as fallbacks, both constants are used directly in the point geometry.
    ''' </summary>
    Const KeyDepthDefault As Double = 1.1041666666666667
    Const WallCopingClearanceDefault As Double = 0.041666666666666664

    ''' <summary>
    ''' Applied over the width b without side_mult, so a negative slope always lowers the barrier
    ''' end relative to the roadway end: -0.02 × 79/12 ft gives -0.132 ft.
    ''' </summary>
    Const LaneSlopeDefault As Double = -0.02


    ''' <summary>
    ''' Point, link and shape codes for each element start from the same CodesSpecific value. These
    ''' instance fields serve both as the registered defaults and as the fallbacks when
    ''' DrawImplement reads the parameters.
    ''' </summary>
    Dim CopingPointCodeDefault As String = CodesSpecific.Codes.CIPCoping.Code
    Dim CopingLinkCodeDefault As String = CodesSpecific.Codes.CIPCoping.Code
    Dim CopingShapeCodeDefault As String = CodesSpecific.Codes.CIPCoping.Code

    Dim BarrierPointCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Dim BarrierLinkCodeDefault As String = CodesSpecific.Codes.Barrier.Code
    Dim BarrierShapeCodeDefault As String = CodesSpecific.Codes.Barrier.Code

    Dim SlabPointCodeDefault As String = CodesSpecific.Codes.Slab.Code
    Dim SlabLinkCodeDefault As String = CodesSpecific.Codes.Slab.Code
    Dim SlabShapeCodeDefault As String = CodesSpecific.Codes.Slab.Code

    Dim RoadwayPointCodeDefault As String = CodesSpecific.Codes.Pave.Code
    Dim RoadwayLinkCodeDefault As String = CodesSpecific.Codes.Pave.Code
    Dim RoadwayShapeCodeDefault As String = CodesSpecific.Codes.Pave.Code

    ''' <summary>
    ''' Base parameters are added first, then this subassembly's, under the exact string keys
    ''' DrawImplement looks up.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsLong
            .Add("Side", SideDefault)
            .Add("InsertionLocation", InsertionLocationDefault)
            ' Registered as BarrierHeight but read into BarrierHeightIndex.
            .Add("BarrierHeight", BarrierHeightIndexDefault)
        End With

        With corridorState.ParamsDouble
            ' Registered as AdjLaneSlope and read back into LaneSlope.
            .Add("AdjLaneSlope", LaneSlopeDefault)
            .Add("KeyDepth", KeyDepthDefault)
            .Add("WallCopingClearance", WallCopingClearanceDefault)
        End With

        With corridorState.ParamsString
            .Add("CopingPointCode", CopingPointCodeDefault)
            .Add("CopingLinkCode", CopingLinkCodeDefault)
            .Add("CopingShapeCode", CopingShapeCodeDefault)

            .Add("BarrierPointCode", BarrierPointCodeDefault)
            .Add("BarrierLinkCode", BarrierLinkCodeDefault)
            .Add("BarrierShapeCode", BarrierShapeCodeDefault)

            .Add("SlabPointCode", SlabPointCodeDefault)
            .Add("SlabLinkCode", SlabLinkCodeDefault)
            .Add("SlabShapeCode", SlabShapeCodeDefault)

            .Add("RoadwayPointCode", RoadwayPointCodeDefault)
            .Add("RoadwayLinkCode", RoadwayLinkCodeDefault)
            .Add("RoadwayShapeCode", RoadwayShapeCodeDefault)
        End With

    End Sub

    Protected Overrides Sub DrawImplement(corridorState As CorridorState)
        With corridorState
            Dim Points = .Points
            Dim Links = .Links
            Dim Shapes = .Shapes

            Dim lngParams = .ParamsLong
            Dim dblParams = .ParamsDouble
            Dim strParams = .ParamsString

            ' Every parameter read below follows one pattern: if Value throws for any reason, the
            ' constant or field default replaces it, so an absent or unreadable parameter never
            ' stops the draw.
            Dim Side As Long = 0
            'Side: 0 - RT; 1 - LT
            Try
                Side = lngParams.Value("Side")
            Catch
                Side = SideDefault
            End Try

            Dim InsertionLocation As Long = 1
            'InsertionLocation: 0 - Coping; 1 - Barrier Centerline
            Try
                InsertionLocation = lngParams.Value("InsertionLocation")
            Catch ex As Exception
                InsertionLocation = InsertionLocationDefault
            End Try

            Dim BarrierHeightIndex As Integer = 1
            Try
                BarrierHeightIndex = lngParams.Value("BarrierHeight")
            Catch ex As Exception
                BarrierHeightIndex = BarrierHeightIndexDefault
            End Try

            Dim LaneSlope As Double = 0.02
            Try
                LaneSlope = dblParams.Value("AdjLaneSlope")
            Catch
                LaneSlope = LaneSlopeDefault
            End Try

            Dim WallCopingClearance As Double = 2 / 12
            Try
                WallCopingClearance = dblParams.Value("WallCopingClearance")
            Catch ex As Exception
                WallCopingClearance = WallCopingClearanceDefault
            End Try

            Dim KeyDepth As Double = 13 / 12
            Try
                KeyDepth = dblParams.Value("KeyDepth")
            Catch ex As Exception
                KeyDepth = KeyDepthDefault
            End Try

            ' String codes fall back to the same fields that were registered as their defaults.
            Dim CopingPointCode As String = ""
            Try
                CopingPointCode = strParams.Value("CopingPointCode")
            Catch
                CopingPointCode = CopingPointCodeDefault
            End Try

            Dim CopingLinkCode As String = ""
            Try
                CopingLinkCode = strParams.Value("CopingLinkCode")
            Catch
                CopingLinkCode = CopingLinkCodeDefault
            End Try

            Dim CopingShapeCode As String = ""
            Try
                CopingShapeCode = strParams.Value("CopingShapeCode")
            Catch
                CopingShapeCode = CopingShapeCodeDefault
            End Try

            Dim BarrierPointCode As String = ""
            Try
                BarrierPointCode = strParams.Value("BarrierPointCode")
            Catch
                BarrierPointCode = BarrierPointCodeDefault
            End Try

            Dim BarrierLinkCode As String = ""
            Try
                BarrierLinkCode = strParams.Value("BarrierLinkCode")
            Catch
                BarrierLinkCode = BarrierLinkCodeDefault
            End Try

            Dim BarrierShapeCode As String = ""
            Try
                BarrierShapeCode = strParams.Value("BarrierShapeCode")
            Catch
                BarrierShapeCode = BarrierShapeCodeDefault
            End Try

            Dim SlabPointCode As String = ""
            Try
                SlabPointCode = strParams.Value("SlabPointCode")
            Catch
                SlabPointCode = SlabPointCodeDefault
            End Try

            Dim SlabLinkCode As String = ""
            Try
                SlabLinkCode = strParams.Value("SlabLinkCode")
            Catch
                SlabLinkCode = SlabLinkCodeDefault
            End Try

            Dim SlabShapeCode As String = ""
            Try
                SlabShapeCode = strParams.Value("SlabShapeCode")
            Catch
                SlabShapeCode = SlabShapeCodeDefault
            End Try

            Dim RoadwayPointCode As String = ""
            Try
                RoadwayPointCode = strParams.Value("RoadwayPointCode")
            Catch
                RoadwayPointCode = RoadwayPointCodeDefault
            End Try

            Dim RoadwayLinkCode As String = ""
            Try
                RoadwayLinkCode = strParams.Value("RoadwayLinkCode")
            Catch
                RoadwayLinkCode = RoadwayLinkCodeDefault
            End Try

            Dim RoadwayShapeCode As String = ""
            Try
                RoadwayShapeCode = strParams.Value("RoadwayShapeCode")
            Catch
                RoadwayShapeCode = RoadwayShapeCodeDefault
            End Try

            ' side_mult scales every horizontal offset below and leaves elevations alone. LT
            ' therefore draws the mirror image about the origin, and LaneSlope keeps the same
            ' meaning on both sides.
            Dim side_mult As Integer = 1
            If Side = CIPParapetTernaryParameter.TernarySide.LT Then
                side_mult = -1
            End If


            ' Dimensions are inches converted to feet. With BarrierHeightIndex 0 the barrier is
            ' 6.375 ft wide, 2.667 ft high and 0.896 ft across the top.
            Dim b As Double = 76.5 / 12 'ft; width
            Dim c As Double = 32 / 12 'ft; height
            Dim d As Double = 10.75 / 12 'ft; top barrier width
            ' Any nonzero index converts to True and selects the larger set: b = 6.583, c = 3.5, d
            ' = 1.021 ft. With that d, e below is 19.5/12 = 1.625 ft.
            If BarrierHeightIndex Then
                b = 79 / 12 'ft; width
                c = 42 / 12 'ft; height
                d = 12.25 / 12 'ft; top barrier width
            End If

            'Extension of parapet wall past jutting sidewalk construction joint
            Dim e As Double = d + 7.25 / 12 'ft
            'Extension of Junction Slab past top inside edge of jutting sidewalk construction joint.
            Dim f As Double = 5.5 / 12 'ft

            ' Holds 17 points, indexed 0 to 16. The link lists refer to them by index, so
            ' renumbering a point means updating every link that uses it.
            Dim PtArray() As Point
            ReDim PtArray(16)

            ' The array bounds fix the link counts at 6 coping, 8 barrier, 4 slab and 4 roadway.
            ' Shapes.Add receives each whole array, so both layouts fill every slot, with each
            ' link starting where the previous one ended.
            Dim CopingLinks(5) As Link
            Dim BarrierLinks(7) As Link
            Dim SlabLinks(3) As Link
            Dim RoadwayLinks(3) As Link

            ' Nonzero InsertionLocation puts roadway point P0 at the origin, with the barrier side
            ' b away. Traced on RT with defaults (b = 6.583, c = 3.5, LaneSlope -0.02, KeyDepth
            ' 1.104), P1 lands at (6.583, -0.132).
            If InsertionLocation Then

                PtArray(0) = Points.Add(0, 0, FDOTSAUtilities.FormatCodes(RoadwayPointCode, ","))
                ' P1 is a corner of the roadway, coping and barrier loops, so it gets all three
                ' codes, comma-joined before FormatCodes.
                PtArray(1) = Points.Add(PtArray(0).Offset + side_mult * b, PtArray(0).Elevation + LaneSlope * b, FDOTSAUtilities.FormatCodes(RoadwayPointCode & "," & BarrierPointCode & "," & CopingPointCode, ","))
                PtArray(2) = Points.Add(PtArray(1).Offset, PtArray(1).Elevation - 3 / 12, FDOTSAUtilities.FormatCodes(SlabPointCode & "," & CopingPointCode, ","))
                PtArray(3) = Points.Add(PtArray(0).Offset, PtArray(0).Elevation - 6 / 12, FDOTSAUtilities.FormatCodes(SlabPointCode, ","))
                PtArray(4) = Points.Add(PtArray(3).Offset, PtArray(3).Elevation - 1, FDOTSAUtilities.FormatCodes(SlabPointCode, ","))
                ' P5 drops 1 ft below P2 rather than below P4, so the slab bottom follows the lane
                ' slope. With defaults, P5 is at elevation -1.382 while P4 is at -1.5.
                PtArray(5) = Points.Add(PtArray(4).Offset + side_mult * b, PtArray(2).Elevation - 1, FDOTSAUtilities.FormatCodes(SlabPointCode & "," & CopingPointCode, ","))
                ' The offset adds e - 0.5 plus the constant WallCopingClearanceDefault, so the
                ' WallCopingClearance parameter does not move this point. With defaults: 6.583 +
                ' 1.125 + 0.042 = 7.75.
                PtArray(6) = Points.Add(PtArray(1).Offset + (e - 0.5 + WallCopingClearanceDefault) * side_mult, PtArray(5).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                ' The key drops by the KeyDepth parameter, -1.382 - 1.104 = -2.486 with defaults,
                ' and P8 then widens it 6 in outward.
                PtArray(7) = Points.Add(PtArray(6).Offset, PtArray(6).Elevation - KeyDepth, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(8) = Points.Add(PtArray(7).Offset + 6 / 12 * side_mult, PtArray(7).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                ' P9 rises back to P1's elevation to close the coping's outer face. P10 then steps
                ' back 7/48 ft (1.75 in) along that top line.
                PtArray(9) = Points.Add(PtArray(8).Offset, PtArray(1).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(10) = Points.Add(PtArray(9).Offset - 7 / 48 * side_mult, PtArray(9).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode & "," & BarrierPointCode, ","))
                ' The height uses the constant KeyDepthDefault, so P11 sits c - 1.104 ft above P1
                ' whatever KeyDepth is: -0.132 + 2.396 = 2.264 with the larger barrier.
                PtArray(11) = Points.Add(PtArray(10).Offset, PtArray(1).Elevation + c - KeyDepthDefault, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                ' P12 to P14 form the top. A 1.25 in step outward reaches 1 ft below the crown,
                ' the outline goes straight up to c, then back inward by the top width d.
                PtArray(12) = Points.Add(PtArray(11).Offset + 1.25 / 12 * side_mult, PtArray(1).Elevation + c - 1, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(13) = Points.Add(PtArray(12).Offset, PtArray(1).Elevation + c, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(14) = Points.Add(PtArray(13).Offset - d * side_mult, PtArray(13).Elevation, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                ' P15 and P16 bring the inner face down to 3 in above P1. P16 also carries the
                ' coping code.
                PtArray(15) = Points.Add(PtArray(1).Offset + 5 / 12 * side_mult, PtArray(1).Elevation + 7 / 12, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(16) = Points.Add(PtArray(1).Offset, PtArray(1).Elevation + 3 / 12, FDOTSAUtilities.FormatCodes(BarrierPointCode & "," & CopingPointCode, ","))
                ' Placed inward and down from P6 by the WallCopingClearance parameter, at (7.708,
                ' -1.423) with the 0.5 in default. It is added with no code and is not stored in
                ' PtArray.
                Points.Add(PtArray(6).Offset - WallCopingClearance * side_mult, PtArray(6).Elevation - WallCopingClearance, String.Empty) 'CopingMidPoint

                ' Roadway loop P0→P1→P2→P3→P0: a quadrilateral 3 in deep at the barrier end and 6
                ' in deep at the origin.
                RoadwayLinks(0) = Links.Add(PtArray(0), PtArray(1), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                RoadwayLinks(1) = Links.Add(PtArray(1), PtArray(2), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                RoadwayLinks(2) = Links.Add(PtArray(2), PtArray(3), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                RoadwayLinks(3) = Links.Add(PtArray(3), PtArray(0), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                Dim RoadwayShape = Shapes.Add(RoadwayLinks, FDOTSAUtilities.FormatCodes(RoadwayShapeCode, ",")) 'Pavement

                ' Coping loop P1→P9→P8→P7→P6→P5→P1, with the key hanging between P6 and P8 below
                ' the slab bottom.
                CopingLinks(0) = Links.Add(PtArray(1), PtArray(9), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(1) = Links.Add(PtArray(9), PtArray(8), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(2) = Links.Add(PtArray(8), PtArray(7), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(3) = Links.Add(PtArray(7), PtArray(6), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(4) = Links.Add(PtArray(6), PtArray(5), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(5) = Links.Add(PtArray(5), PtArray(1), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                Dim CopingShape = Shapes.Add(CopingLinks, FDOTSAUtilities.FormatCodes(CopingShapeCode, ",")) 'Coping

                ' Slab loop P2→P5→P4→P3→P2. Its top edge repeats the roadway's P2–P3 edge as a
                ' separate link in the opposite direction.
                SlabLinks(0) = Links.Add(PtArray(2), PtArray(5), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                SlabLinks(1) = Links.Add(PtArray(5), PtArray(4), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                SlabLinks(2) = Links.Add(PtArray(4), PtArray(3), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                SlabLinks(3) = Links.Add(PtArray(3), PtArray(2), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                Dim SlabShape = Shapes.Add(SlabLinks, FDOTSAUtilities.FormatCodes(SlabShapeCode, ",")) 'Slab

                ' Barrier loop starts and ends at P1, climbing the outer side through P10 to P13
                ' and descending the inner face through P14 to P16.
                BarrierLinks(0) = Links.Add(PtArray(1), PtArray(10), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(1) = Links.Add(PtArray(10), PtArray(11), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(2) = Links.Add(PtArray(11), PtArray(12), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(3) = Links.Add(PtArray(12), PtArray(13), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(4) = Links.Add(PtArray(13), PtArray(14), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(5) = Links.Add(PtArray(14), PtArray(15), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(6) = Links.Add(PtArray(15), PtArray(16), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(7) = Links.Add(PtArray(16), PtArray(1), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                Dim BarrierShape = Shapes.Add(BarrierLinks, FDOTSAUtilities.FormatCodes(BarrierShapeCode, ",")) 'Barrier

            Else

                ' InsertionLocation 0 puts P0 WallCopingClearance outward and up from the origin.
                ' Traced on RT with defaults, P0 is (0.042, 0.042), P1 is (-1.083, 0.042), P3 is
                ' (-1.083, 1.292), P4 is (0.583, 1.292) and the key bottom P5 is (0.583, -1.063).
                PtArray(0) = Points.Add(WallCopingClearance * side_mult, WallCopingClearance, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(1) = Points.Add(PtArray(0).Offset - (e - 0.5) * side_mult, PtArray(0).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(2) = Points.Add(PtArray(1).Offset, PtArray(1).Elevation + 1, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(3) = Points.Add(PtArray(2).Offset, PtArray(2).Elevation + 3 / 12, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                ' The coping top spans e plus the constant WallCopingClearanceDefault, 1.625 +
                ' 0.042 = 1.667 ft with defaults, independent of the parameter.
                PtArray(4) = Points.Add(PtArray(3).Offset + (e + WallCopingClearanceDefault) * side_mult, PtArray(3).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(5) = Points.Add(PtArray(4).Offset, PtArray(0).Elevation - KeyDepth, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                PtArray(6) = Points.Add(PtArray(0).Offset, PtArray(5).Elevation, FDOTSAUtilities.FormatCodes(CopingPointCode, ","))
                ' The roadway end lies b back from P3 toward the lane and rises by -b × LaneSlope,
                ' matching the other layout's slope: 1.292 + 0.132 = 1.423 with defaults.
                PtArray(7) = Points.Add(PtArray(3).Offset - b * side_mult, PtArray(3).Elevation - b * LaneSlope, FDOTSAUtilities.FormatCodes(RoadwayPointCode, ","))
                ' P8 is the roadway bottom 6 in below P7, and P9 the slab bottom 1 ft lower still.
                PtArray(8) = Points.Add(PtArray(7).Offset, PtArray(7).Elevation - 6 / 12, FDOTSAUtilities.FormatCodes(RoadwayPointCode, ","))
                PtArray(9) = Points.Add(PtArray(8).Offset, PtArray(8).Elevation - 1, FDOTSAUtilities.FormatCodes(SlabPointCode, ","))
                PtArray(10) = Points.Add(PtArray(3).Offset, PtArray(3).Elevation + 3 / 12, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(11) = Points.Add(PtArray(10).Offset + 5 / 12 * side_mult, PtArray(10).Elevation + 7 / 12, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                ' Barrier height is measured from P3 in this layout, giving 1.292 + 3.5 = 4.792
                ' with defaults.
                PtArray(12) = Points.Add(PtArray(11).Offset + 3 / 16 * side_mult, PtArray(3).Elevation + c, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(13) = Points.Add(PtArray(12).Offset + d * side_mult, PtArray(12).Elevation, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(14) = Points.Add(PtArray(13).Offset, PtArray(13).Elevation - 1, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                PtArray(15) = Points.Add(PtArray(14).Offset - 1.25 / 12 * side_mult, PtArray(14).Elevation - 1.25 / 12, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))
                ' P16 takes P4's elevation, which equals P3's, so the barrier's outer face ends on
                ' the coping top.
                PtArray(16) = Points.Add(PtArray(15).Offset, PtArray(4).Elevation, FDOTSAUtilities.FormatCodes(BarrierPointCode, ","))

                ' Roadway loop P7→P3→P2→P8→P7. P2 lies 0.25 ft below P3, so the roadway's end face
                ' runs down the coping side.
                RoadwayLinks(0) = Links.Add(PtArray(7), PtArray(3), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                RoadwayLinks(1) = Links.Add(PtArray(3), PtArray(2), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                RoadwayLinks(2) = Links.Add(PtArray(2), PtArray(8), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                RoadwayLinks(3) = Links.Add(PtArray(8), PtArray(7), FDOTSAUtilities.FormatCodes(RoadwayLinkCode, ","))
                Dim RoadwayShape = Shapes.Add(RoadwayLinks, FDOTSAUtilities.FormatCodes(RoadwayShapeCode, ",")) 'Pavement

                ' Coping loop P0→P1→P3→P4→P5→P6→P0. The P1→P3 link passes straight over P2, which
                ' the roadway and slab loops use as a corner.
                CopingLinks(0) = Links.Add(PtArray(0), PtArray(1), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(1) = Links.Add(PtArray(1), PtArray(3), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(2) = Links.Add(PtArray(3), PtArray(4), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(3) = Links.Add(PtArray(4), PtArray(5), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(4) = Links.Add(PtArray(5), PtArray(6), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                CopingLinks(5) = Links.Add(PtArray(6), PtArray(0), FDOTSAUtilities.FormatCodes(CopingLinkCode, ","))
                Dim CopingShape = Shapes.Add(CopingLinks, FDOTSAUtilities.FormatCodes(CopingShapeCode, ",")) 'Coping

                ' Slab loop P1→P9→P8→P2→P1 sits under the roadway and shares the P8–P2 line with
                ' it.
                SlabLinks(0) = Links.Add(PtArray(1), PtArray(9), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                SlabLinks(1) = Links.Add(PtArray(9), PtArray(8), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                SlabLinks(2) = Links.Add(PtArray(8), PtArray(2), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                SlabLinks(3) = Links.Add(PtArray(2), PtArray(1), FDOTSAUtilities.FormatCodes(SlabLinkCode, ","))
                Dim SlabShape = Shapes.Add(SlabLinks, FDOTSAUtilities.FormatCodes(SlabShapeCode, ",")) 'Slab

                ' Barrier loop starts and ends at P3, the top inner corner of the coping in this
                ' layout.
                BarrierLinks(0) = Links.Add(PtArray(3), PtArray(10), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(1) = Links.Add(PtArray(10), PtArray(11), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(2) = Links.Add(PtArray(11), PtArray(12), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(3) = Links.Add(PtArray(12), PtArray(13), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(4) = Links.Add(PtArray(13), PtArray(14), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(5) = Links.Add(PtArray(14), PtArray(15), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(6) = Links.Add(PtArray(15), PtArray(16), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                BarrierLinks(7) = Links.Add(PtArray(16), PtArray(3), FDOTSAUtilities.FormatCodes(BarrierLinkCode, ","))
                Dim BarrierShape = Shapes.Add(BarrierLinks, FDOTSAUtilities.FormatCodes(BarrierShapeCode, ",")) 'Barrier

            End If

        End With
    End Sub

End Class
