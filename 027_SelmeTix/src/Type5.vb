' Builds a corridor cross-section for a traffic separator as a closed shape with a crowned top
' surface, two side faces and a datum underside. GetInputParametersImplement registers named
' parameters and defaults, and DrawImplement reads them back by the same names, falling back to
' TrafficSeparator defaults when a lookup throws. In layout mode the width and crown rise come
' from a size index. Otherwise the width and cross slope come from a marked point measured against
' the baseline alignment origin, and the crown comes from an intersection helper. Points are added
' first, then links are joined head to tail around the perimeter, and that ordered link array
' defines the shape boundary.
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities
Imports PELTELINSubAssemblyUtilities
Imports System.Math

Public Class Type5
    Inherits SATemplate
    ''' <summary>
    ''' Adds no logical names of its own and relies only on the base class.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As CorridorState)

        MyBase.GetLogicalNamesImplement(corridorState)

    End Sub

    ''' <summary>
    ''' Each name added here must match the key DrawImplement passes to Value exactly; a mismatch
    ''' makes that lookup throw, and the default is then used instead.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        Dim ParamLong As ParamLongCollection = corridorState.ParamsLong
        Dim ParamString As ParamStringCollection = corridorState.ParamsString

        ' SeparatorSize is an index (0, 1 or 2) that DrawImplement maps to a separator width and
        ' crown rise.
        ParamLong.Add("SeparatorSize", TrafficSeparator.SeparatorSize)

        ParamString.Add("MarkedPointName", TrafficSeparator.MarkedPointName)
        ParamString.Add("LinkCodeTop", TrafficSeparator.LinkCodeTop)
        ParamString.Add("LinkCodeDatum", TrafficSeparator.LinkCodeDatum)
        ' The user-facing name is ShapeCodeTrafficSeparator, but its default and the code appended
        ' in DrawImplement both come from TrafficSeparator.ShapeCodeBarrier.
        ParamString.Add("ShapeCodeTrafficSeparator", TrafficSeparator.ShapeCodeBarrier)

    End Sub
    ''' <summary>
    ''' Declares no outputs beyond those of the base class.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(corridorState As CorridorState)

        MyBase.GetOutputParametersImplement(corridorState)

    End Sub
    ''' <summary>
    ''' Reads parameters, chooses fixed or marked-point geometry depending on corridor mode, then
    ''' adds points, links and one shape to the corridor state.
    ''' </summary>
    Protected Overrides Sub DrawImplement(corridorState As CorridorState)

        Dim CCParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim CCParamsString As ParamStringCollection = corridorState.ParamsString
        Dim CCPoints As PointCollection = corridorState.Points
        Dim CCLinks As LinkCollection = corridorState.Links
        Dim CCShapes As ShapeCollection = corridorState.Shapes

        Dim SeparatorSize As Integer
        Dim MarkedPointName, LinkCodeTop, LinkCodeDatum, ShapeCodeTrafficSeparator As String
        Dim SeparatorDepth, ArcExcessLength As Double

        ' A missing size quietly falls back to the default index and does not stop drawing.
        Try
            SeparatorSize = CCParamsLong.Value("SeparatorSize")
        Catch ex As Exception
            SeparatorSize = TrafficSeparator.SeparatorSize
        End Try

        ' A missing marked point name is the only fatal input: the error is recorded and nothing
        ' is drawn, even in layout mode, which never uses the marked point.
        Try
            MarkedPointName = CCParamsString.Value("MarkedPointName")
        Catch ex As Exception
            MarkedPointName = TrafficSeparator.MarkedPointName
            RecordError(corridorState, -2147221478, "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
            Exit Sub
        End Try

        ' User codes and the default code are joined into one comma-separated list, which
        ' FormatCodes later splits on the comma; if the lookup throws, only the default code is
        ' kept.
        Try
            LinkCodeTop = CCParamsString.Value("LinkCodeTop") & "," & TrafficSeparator.LinkCodeTop
        Catch ex As Exception
            LinkCodeTop = TrafficSeparator.LinkCodeTop
        End Try

        Try
            LinkCodeDatum = CCParamsString.Value("LinkCodeDatum") & "," & TrafficSeparator.LinkCodeDatum

        Catch ex As Exception
            LinkCodeDatum = TrafficSeparator.LinkCodeDatum
        End Try

        Try
            ShapeCodeTrafficSeparator = CCParamsString.Value("ShapeCodeTrafficSeparator") & "," & TrafficSeparator.ShapeCodeBarrier
        Catch ex As Exception
            ShapeCodeTrafficSeparator = TrafficSeparator.ShapeCodeBarrier
        End Try

        ' Any index other than 0, 1 or 2 leaves SeparatorDepth and ArcExcessLength at zero, so the
        ' right-side points land on the left-side offsets. Size 1, for example, gives a 6 ft width
        ' and a 1/2 in crown rise.
        If SeparatorSize = 0 Then
            SeparatorDepth = Units.Feet4
            ArcExcessLength = Units.QuarterInch
        ElseIf SeparatorSize = 1 Then
            SeparatorDepth = Units.Feet6
            ArcExcessLength = Units.HalfInch
        ElseIf SeparatorSize = 2 Then
            SeparatorDepth = Units.Feet8 + Units.Inch6
            ArcExcessLength = Units.ThreeQuarterInch
        End If

        Dim Points(7) As Autodesk.Civil.DatabaseServices.Point
        Dim Links(7) As Link
        Dim Shape As Autodesk.Civil.DatabaseServices.Shape
        Dim markedPoint As ParamPoint
        Dim StationMP, OffsetMP, OffsetDiff, ElevDiff, ElevSlope As Double

        ' Layout mode draws a level separator. The faces are at offset 0 and at SeparatorDepth.
        ' The top points sit 2 in inward and 6 in up from the faces, and the datum points sit 4 in
        ' below them. The crown is at mid-width, ArcExcessLength above the top points, and its
        ' datum point is 6 in below the crown. With size 1, the crown is at offset 3 ft and 6.5 in
        ' above the faces.
        If corridorState.Mode = CorridorMode.Layout Then

            ' Traffic Separator

            REM FACE LEFT SIDE
            Points(0) = CCPoints.Add(0, 0, TrafficSeparator.PointCodeFACEL)
            REM TOP LEFT SIDE
            Points(1) = CCPoints.Add(Points(0).Offset + Units.Inch2, Points(0).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPL)
            REM CURB DATUM LEFT SIDE
            Points(2) = CCPoints.Add(Points(0).Offset, Points(0).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            REM FACE RIGHT SIDE
            Points(3) = CCPoints.Add(Points(0).Offset + SeparatorDepth, Points(0).Elevation, TrafficSeparator.PointCodeFACER)
            REM TOP RIGHT SIDE
            Points(4) = CCPoints.Add(Points(3).Offset - Units.Inch2, Points(3).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPR)
            REM CURB DATUM RIGHT SIDE
            Points(5) = CCPoints.Add(Points(3).Offset, Points(3).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            REM TOP CENTER
            Points(6) = CCPoints.Add(Points(0).Offset + (SeparatorDepth / 2), Points(1).Elevation + ArcExcessLength, TrafficSeparator.PointCodeTOPC)
            REM CURB DATUM CENTER
            Points(7) = CCPoints.Add(Points(6).Offset, Points(6).Elevation - Units.Inch6, TrafficSeparator.PointCodeEmpty)

            REM TOP LEFT
            Links(0) = CCLinks.Add(Points(0), Points(1), FormatCodes(LinkCodeTop, ","))
            REM LEFT TO CENTER
            Links(1) = CCLinks.Add(Points(1), Points(6), FormatCodes(LinkCodeTop, ","))
            REM CENTER TO RIGHT
            Links(2) = CCLinks.Add(Points(6), Points(4), FormatCodes(LinkCodeTop, ","))
            REM TOP RIGHT
            Links(3) = CCLinks.Add(Points(4), Points(3), FormatCodes(LinkCodeTop, ","))
            REM FACE OF RIGHT CONNECTION
            Links(4) = CCLinks.Add(Points(3), Points(5), TrafficSeparator.LinkCodeEmpty)
            REM CURB RIGHT SIDE
            Links(5) = CCLinks.Add(Points(5), Points(7), FormatCodes(LinkCodeDatum, ","))
            REM CENTER TO LEFT
            Links(6) = CCLinks.Add(Points(7), Points(2), FormatCodes(LinkCodeDatum, ","))
            REM CURB LEFT SIDE
            Links(7) = CCLinks.Add(Points(2), Points(0), TrafficSeparator.LinkCodeEmpty)

            ' The links run around the perimeter as 0→1→6→4→3→5→7→2→0, closing the loop the shape
            ' needs.
            Shape = CCShapes.Add(Links, FormatCodes(ShapeCodeTrafficSeparator, ","))

        Else

            ' Any failure while finding the marked point or alignment is swallowed. SeparatorDepth
            ' then keeps its size-based value, and ElevDiff and ElevSlope stay 0, so a level
            ' separator is drawn.
            Try

                REM GET MARKED POINT

                markedPoint = GetMarkedPoint(MarkedPointName, corridorState)

                REM GET ELEVATION AT MARKED POINT STATION

                Dim doc As Database, wTrans As TransactionManager
                ' The alignment is opened read-only through the working database's transaction
                ' manager.
                doc = HostApplicationServices.WorkingDatabase
                wTrans = doc.TransactionManager

                Dim AlignId As ObjectId
                Dim orgPt As PointInMem = New PointInMem
                ' The alignment id and the origin point used below both come from
                ' GetAlignmentAndOrigin.
                GetAlignmentAndOrigin(corridorState, AlignId, orgPt)

                Dim wAlign As Alignment
                wAlign = wTrans.GetObject(AlignId, OpenMode.ForRead)

                ' StationOffset converts the marked point's coordinates into an offset from the
                ' alignment, so that it can be compared with the origin offset.
                wAlign.StationOffset(markedPoint.Station, markedPoint.Offset, StationMP, OffsetMP)

                ' The width is the horizontal gap from the origin to the marked point, and
                ' ElevSlope is rise over run. For example, offsets 10 and 16 with a 0.12 rise give
                ' a width of 6 and a slope of 0.02. A zero gap yields Infinity or NaN rather than
                ' an exception, so the Catch does not see it.
                OffsetDiff = OffsetMP - orgPt.Offset
                ElevDiff = markedPoint.Elevation - orgPt.Elevation
                ElevSlope = ElevDiff / OffsetDiff

                ' The marked-point width replaces the size-based width; the right face is also
                ' raised by ElevDiff below.
                SeparatorDepth = OffsetDiff

            Catch ex As Exception

            End Try


            REM FACE LEFT SIDE
            Points(0) = CCPoints.Add(0, 0, TrafficSeparator.PointCodeFACEL)
            REM TOP LEFT SIDE
            Points(1) = CCPoints.Add(Points(0).Offset + Units.Inch2, Points(0).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPL)
            REM CURB DATUM LEFT SIDE
            Points(2) = CCPoints.Add(Points(0).Offset, Points(0).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            REM FACE RIGHT SIDE
            Points(3) = CCPoints.Add(Points(0).Offset + SeparatorDepth, Points(0).Elevation + ElevDiff, TrafficSeparator.PointCodeFACER)
            REM TOP RIGHT SIDE
            Points(4) = CCPoints.Add(Points(3).Offset - Units.Inch2, Points(3).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPR)
            REM CURB DATUM RIGHT SIDE
            Points(5) = CCPoints.Add(Points(3).Offset, Points(3).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            REM P0-P1 SLOPE
            Dim P0P1Slope As Double = 0.02
            REM P1 UP SLOPE
            Dim P1UpSlope As Double = 1.0
            REM P4 DOWN SLOPE
            Dim P4DownSlope As Double = -1.0
            Dim LaneSlope As Double = SeparatorDepth + 1.0

            REM CENTER POINT INTERSECTION
            Dim ptCenter As Point2d
            Dim Intersect As Boolean = False
            ' The top-left point is passed with slopes 0.02 and 1.0, and the top-right point with
            ' 0.02 and -1.0, together with LaneSlope. Intersect reports whether a crown point was
            ' returned.
            ptCenter = GetIntersectionOf_Point1Slope1_Point2Slope2(Points(1).Offset, Points(1).Elevation,
                                                              P0P1Slope, P1UpSlope,
                                                              Points(4).Offset, Points(4).Elevation,
                                                              P0P1Slope, P4DownSlope,
                                                              LaneSlope, Intersect)

            REM Mid Distance
            Dim MidDistBT As Double = SeparatorDepth / 2
            ' MidDistBT is half the width, and the adjustment removes the 2 in inset of the top
            ' points; a 6 ft width gives 3 and about 2.833.
            Dim MidDistBTAdj As Double = MidDistBT - Units.Inch2

            REM IF CURVE INTERSECTS BARRIER TOP
            If Intersect Then
                ' The crown takes the helper's returned offset and elevation directly.
                Points(6) = CCPoints.Add(ptCenter.X, ptCenter.Y, TrafficSeparator.PointCodeTOPC)

                ' The datum centre is projected along the 0.02 slope from the left top point when
                ' the crown is at or past mid-width, and from the right top point otherwise, then
                ' dropped 6 in. With the left top point at 0.5 and an adjustment of 2.833, the
                ' elevation is 0.5 + 0.0567 − 0.5 = 0.0567.
                If Points(6).Offset >= MidDistBT Then
                    Dim elevP4 As Double = Points(1).Elevation + (P0P1Slope * MidDistBTAdj) - Units.Inch6
                    Points(7) = CCPoints.Add(MidDistBT, elevP4, TrafficSeparator.PointCodeEmpty)
                Else
                    Dim elevP4 As Double = Points(4).Elevation + (P0P1Slope * MidDistBTAdj) - Units.Inch6
                    Points(7) = CCPoints.Add(MidDistBT, elevP4, TrafficSeparator.PointCodeEmpty)
                End If

                ' The links follow the same perimeter order as in layout mode, so the shape closes
                ' the same way.
                Links(0) = CCLinks.Add(Points(0), Points(1), FormatCodes(LinkCodeTop, ","))
                REM LEFT TO CENTER
                Links(1) = CCLinks.Add(Points(1), Points(6), FormatCodes(LinkCodeTop, ","))
                REM CENTER TO RIGHT
                Links(2) = CCLinks.Add(Points(6), Points(4), FormatCodes(LinkCodeTop, ","))
                REM TOP RIGHT
                Links(3) = CCLinks.Add(Points(4), Points(3), FormatCodes(LinkCodeTop, ","))
                REM FACE OF RIGHT CONNECTION
                Links(4) = CCLinks.Add(Points(3), Points(5), TrafficSeparator.LinkCodeEmpty)
                REM CURB RIGHT SIDE
                Links(5) = CCLinks.Add(Points(5), Points(7), FormatCodes(LinkCodeDatum, ","))
                REM CENTER TO LEFT
                Links(6) = CCLinks.Add(Points(7), Points(2), FormatCodes(LinkCodeDatum, ","))
                REM CURB LEFT SIDE
                Links(7) = CCLinks.Add(Points(2), Points(0), TrafficSeparator.LinkCodeEmpty)

            Else
                REM CURVE FACE LEFT DOES NOT INTERSECT WITH CURVE FACE RIGHT
                Dim elevP4 As Double = Points(1).Elevation + (MidDistBTAdj * ElevSlope) - Units.Inch6
                ' Without a crown, the datum centre is projected from the top-left point along the
                ' marked-point cross slope, then dropped 6 in.
                Points(6) = CCPoints.Add(MidDistBT, elevP4, TrafficSeparator.PointCodeEmpty)

                Dim dx As Double = (Points(4).Offset - Points(1).Offset) / 2
                Dim dy As Double = (Points(4).Elevation - Points(1).Elevation) / 2
                ' This point marks the midpoint of the straight top chord with the crown code; no
                ' link below uses it.
                Points(7) = CCPoints.Add(Points(1).Offset + dx, Points(1).Elevation + dy, TrafficSeparator.PointCodeTOPC)

                ' Links(2) is left unassigned in this branch because the top runs straight from
                ' point 1 to point 4.
                Links(0) = CCLinks.Add(Points(0), Points(1), FormatCodes(LinkCodeTop, ","))
                REM LEFT TO RIGHT
                Links(1) = CCLinks.Add(Points(1), Points(4), FormatCodes(LinkCodeTop, ","))
                REM TOP RIGHT
                Links(3) = CCLinks.Add(Points(4), Points(3), FormatCodes(LinkCodeTop, ","))
                REM FACE OF RIGHT CONNECTION
                Links(4) = CCLinks.Add(Points(3), Points(5), TrafficSeparator.LinkCodeEmpty)
                REM CURB RIGHT SIDE
                Links(5) = CCLinks.Add(Points(5), Points(6), FormatCodes(LinkCodeDatum, ","))
                REM CENTER TO LEFT
                Links(6) = CCLinks.Add(Points(6), Points(2), FormatCodes(LinkCodeDatum, ","))
                REM CURB LEFT SIDE
                Links(7) = CCLinks.Add(Points(2), Points(0), TrafficSeparator.LinkCodeEmpty)
                ' The array is rebuilt without the empty Links(2) slot, leaving seven links in the
                ' loop 0→1→4→3→5→6→2→0 for the shape.
                Links = New Link() {Links(0), Links(1), Links(3), Links(4), Links(5), Links(6), Links(7)}

            End If

            ' The shape is built from whichever link array the chosen branch left: eight links
            ' when a crown was found, seven otherwise.
            Shape = CCShapes.Add(Links, FormatCodes(ShapeCodeTrafficSeparator, ","))

        End If

    End Sub

End Class
