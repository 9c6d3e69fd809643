' Builds the cross-section of a traffic separator as a Civil 3D subassembly. Type2 registers its
' size setting and its code and name strings, then DrawImplement reads them back, falling back to
' TrafficSeparator defaults, and adds ten points, a chain of links and one closed shape. In layout
' mode the width comes from a fixed size table and the base stays level. In other modes the right
' edge is moved to the offset and elevation of a marked point, and the centre top is found by a
' line intersection. When that intersection does not converge, a simpler nine-link outline is
' drawn instead.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Civil = Autodesk.Civil
Imports PELTELINSubAssemblyUtilities
Imports AcadDb = Autodesk.AutoCAD.DatabaseServices
Imports Conf = System.Configuration
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.Runtime

''' <summary>
''' Each override calls MyBase first, so this class only adds to the parameters that SATemplate
''' declares.
''' </summary>
Public Class Type2
    Inherits SATemplate

    Protected Overrides Sub GetLogicalNamesImplement(corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
    End Sub

    Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim params As ParamLongCollection = corridorState.ParamsLong
        Dim paramsString As ParamStringCollection = corridorState.ParamsString


        ' The size is stored as a long parameter, and DrawImplement only recognises the values 0,
        ' 1 and 2.
        params.Add("SeparatorSize", TrafficSeparator.SeparatorSize)


        paramsString.Add("MarkedPointName", TrafficSeparator.MarkedPointName)
        paramsString.Add("LinkCodeTop", TrafficSeparator.LinkCodeTop)
        paramsString.Add("LinkCodeDatum", TrafficSeparator.LinkCodeDatum)
        ' The parameter is named ShapeCodeTrafficSeparator, but its default is taken from
        ' TrafficSeparator.ShapeCodeBarrier.
        paramsString.Add("ShapeCodeTrafficSeparator", TrafficSeparator.ShapeCodeBarrier)
    End Sub
    Protected Overrides Sub GetOutputParametersImplement(corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
    End Sub
    Protected Overrides Sub DrawImplement(corridorState As CorridorState)
        Dim _params As ParamLongCollection = corridorState.ParamsLong
        Dim _paramsString As ParamStringCollection = corridorState.ParamsString
        Dim _points As PointCollection = corridorState.Points
        Dim _links As LinkCollection = corridorState.Links
        Dim _shapes As ShapeCollection = corridorState.Shapes

        Dim separatorSize As Integer
        Dim markedPointName As String
        Dim linkCodeTop, linkCodeDatum, shapeCode As String
        ' Each parameter read sits in its own Try, so a missing value falls back to its
        ' TrafficSeparator default without stopping the draw.
        Try
            separatorSize = _params.Value("SeparatorSize")
        Catch ex As Exception
            separatorSize = TrafficSeparator.SeparatorSize
        End Try
        ' The marked point name is the one parameter with no fallback. If it cannot be read, an
        ' Ignore-level error is recorded and the method returns before any geometry is added.
        Try
            markedPointName = _paramsString.Value("MarkedPointName")
        Catch ex As Exception
            markedPointName = TrafficSeparator.MarkedPointName
            FDOTSAUtilities.RecordError(corridorState, CorridorError.Ignore, "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
            Return
        End Try
        Try
            ' The user's code and the default code are joined with a comma, so each link carries
            ' both codes once FormatCodes splits the string. If the read fails, only the default
            ' code is used.
            linkCodeTop = _paramsString.Value("LinkCodeTop") & "," & TrafficSeparator.LinkCodeTop

        Catch ex As Exception
            linkCodeTop = TrafficSeparator.LinkCodeTop
        End Try
        Try
            linkCodeDatum = _paramsString.Value("LinkCodeDatum") & "," & TrafficSeparator.LinkCodeDatum

        Catch ex As Exception
            linkCodeDatum = TrafficSeparator.LinkCodeDatum
        End Try
        Try
            shapeCode = _paramsString.Value("ShapeCodeTrafficSeparator") & "," & TrafficSeparator.ShapeCodeBarrier

        Catch ex As Exception
            shapeCode = TrafficSeparator.ShapeCodeBarrier
        End Try

        Dim widthSeparator As Double
        Dim offsetBuffer As Double

        'Set Sizing (SeparatorSize)
        If separatorSize = 0 Then
            widthSeparator = Units.Feet4
            offsetBuffer = Units.QuarterInch
        ElseIf separatorSize = 1 Then
            widthSeparator = Units.Feet6
            offsetBuffer = Units.HalfInch
        ElseIf separatorSize = 2 Then
            widthSeparator = Units.Feet8 + Units.Inch6
            offsetBuffer = Units.ThreeQuarterInch
        End If
        ' In layout mode fullWidth keeps this table width. In other modes it is replaced by the
        ' offset measured to the marked point.
        Dim fullWidth As Double = widthSeparator

        ' Both arrays hold ten slots. The layout path fills every slot, while the non-converged
        ' path trims links to nine.
        Dim points As Point() = New Point(9) {}
        Dim links As Link() = New Link(9) {}
        Dim shape As Shape
        ' In the fixed layout the outline is symmetric. Points 0 to 3 form the left face, points 4
        ' to 7 mirror them at fullWidth, and points 8 and 9 form the centre top and centre bottom.
        If corridorState.Mode = CorridorMode.Layout Then
            'Add points

            points(0) = _points.Add(0.0, 0.0, TrafficSeparator.PointCodeEmpty)
            ' Each point is placed relative to an earlier one, so the order of the Add calls
            ' matters. Point 2 ends up Inch9 in from the edge and Inch2 plus Inch3 above it.
            points(1) = _points.Add(points(0).Offset, points(0).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACEL)
            points(2) = _points.Add(points(1).Offset + Units.Inch9, points(1).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPL)
            points(3) = _points.Add(points(0).Offset, points(0).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            points(4) = _points.Add(points(0).Offset + fullWidth, points(0).Elevation, TrafficSeparator.PointCodeEmpty)
            points(5) = _points.Add(points(4).Offset, points(4).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACER)
            points(6) = _points.Add(points(5).Offset - Units.Inch9, points(5).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPR)
            points(7) = _points.Add(points(4).Offset, points(4).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            ' The centre top is lifted offsetBuffer above point 2. With size 1 it sits at half of
            ' Feet6 across and HalfInch above the left top.
            points(8) = _points.Add(points(0).Offset + (fullWidth / 2), points(2).Elevation + offsetBuffer, TrafficSeparator.PointCodeTOPC)
            points(9) = _points.Add(points(0).Offset + (fullWidth / 2), points(8).Elevation - Units.Inch6, TrafficSeparator.PointCodeEmpty)

            'Add links connecting the points
            links(0) = _links.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
            links(1) = _links.Add(points(1), points(2), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
            links(2) = _links.Add(points(2), points(8), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
            links(3) = _links.Add(points(8), points(6), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
            links(4) = _links.Add(points(6), points(5), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
            links(5) = _links.Add(points(5), points(4), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
            links(6) = _links.Add(points(4), points(7), TrafficSeparator.LinkCodeEmpty)

            links(7) = _links.Add(points(7), points(9), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
            links(8) = _links.Add(points(9), points(3), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
            links(9) = _links.Add(points(3), points(0), TrafficSeparator.LinkCodeEmpty)

            'Add shape connecting the links
            shape = _shapes.Add(links, FDOTSAUtilities.FormatCodes(shapeCode, ","))
        Else

            Dim markedPoint As ParamPoint
            Dim riseElevation As Double
            Dim slope As Double

            ' If any step in this block throws, the empty Catch leaves fullWidth at the table
            ' width and riseElevation and slope at 0. The outline then falls back to a level base.
            Try
                markedPoint = FDOTSAUtilities.GetMarkedPoint(markedPointName, corridorState)
                Dim db As AcadDb.Database = AcadDb.HostApplicationServices.WorkingDatabase
                Dim tr As AcadDb.TransactionManager = db.TransactionManager

                Dim alignmentId As AcadDb.ObjectId
                Dim calcOrigin As New PointInMem()
                ' This call fills alignmentId and calcOrigin, which are used to measure the marked
                ' point relative to the subassembly origin.
                FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, alignmentId, calcOrigin)

                Dim alignment As Alignment = _
                    DirectCast(tr.GetObject(alignmentId, AcadDb.OpenMode.ForRead, False, True), Alignment)
                Dim station As Double
                Dim offset As Double
                ' The marked point is converted through the alignment, and only the resulting
                ' offset is kept.
                alignment.StationOffset(markedPoint.Station, markedPoint.Offset, station, offset)


                ' Run and rise are measured from the origin. For example, a marked point 8 units
                ' out and 0.16 higher gives a slope of 0.02 and a fullWidth of 8.
                Dim runOffset As Double = offset - calcOrigin.Offset
                riseElevation = markedPoint.Elevation - calcOrigin.Elevation

                slope = riseElevation / runOffset
                fullWidth = runOffset

            Catch ex As Exception

            End Try
            'fullwidth = dim along same location as marked point
            'findslope = rise/run


            'Add points

            points(0) = _points.Add(0.0, 0.0, TrafficSeparator.PointCodeEmpty)
            points(1) = _points.Add(points(0).Offset, points(0).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACEL)
            points(2) = _points.Add(points(1).Offset + Units.Inch9, points(1).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPL)
            points(3) = _points.Add(points(0).Offset, points(0).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)

            ' Only point 4 takes the rise, and points 5 to 7 follow it through their relative
            ' placement. The right face therefore sits riseElevation above the left face.
            points(4) = _points.Add(points(0).Offset + fullWidth, points(0).Elevation + riseElevation, TrafficSeparator.PointCodeEmpty)
            points(5) = _points.Add(points(4).Offset, points(4).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACER)
            points(6) = _points.Add(points(5).Offset - Units.Inch9, points(5).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPR)
            points(7) = _points.Add(points(4).Offset, points(4).Elevation - Units.Inch4, TrafficSeparator.PointCodeEmpty)


            ' These values, together with the two top points, are passed to the intersection
            ' helper. shoulderSlope is also used below to set the height of point 9.
            Dim shoulderSlope = 0.02
            Dim slopeP2P0 = 1.0
            Dim slopeP1P7 = -1.0
            Dim yIntercept = fullWidth + 1.0

            Dim Converged As Boolean = False

            ' The helper returns a candidate centre-top position and reports through Converged
            ' whether a usable intersection was found.
            Dim point8Vector As Point2d = FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(
                points(2).Offset, points(2).Elevation, shoulderSlope, slopeP2P0,
                points(6).Offset, points(6).Elevation, shoulderSlope, slopeP1P7,
                yIntercept, Converged)

            Dim halfWidth As Double = fullWidth / 2
            ' Point 2 sits Inch9 from the left edge and point 6 sits Inch9 from the right edge. So
            ' offsetAdjusted is the horizontal distance from either top point to the centre line.
            Dim offsetAdjusted As Double = halfWidth - Units.Inch9

            If Converged Then
                points(8) = _points.Add(point8Vector.X, point8Vector.Y, TrafficSeparator.PointCodeTOPC)
                'need to check offset of 8 compared to offset of triangle pt3 and pt4
                If points(8).Offset >= halfWidth Then
                    'pt8 offset is greater than buffer side, use buffer side
                    Dim pt9Elev As Double = points(2).Elevation + shoulderSlope * offsetAdjusted - Units.Inch6
                    points(9) = _points.Add(halfWidth, pt9Elev, TrafficSeparator.PointCodeEmpty)
                Else
                    'pt8 is inside, use opposite
                    Dim pt9Elev As Double = points(6).Elevation + shoulderSlope * offsetAdjusted - Units.Inch6
                    points(9) = _points.Add(halfWidth, pt9Elev, TrafficSeparator.PointCodeEmpty)
                End If


                'Add links connecting the points
                links(0) = _links.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(1) = _links.Add(points(1), points(2), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(2) = _links.Add(points(2), points(8), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(3) = _links.Add(points(8), points(6), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(4) = _links.Add(points(6), points(5), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(5) = _links.Add(points(5), points(4), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(6) = _links.Add(points(4), points(7), TrafficSeparator.LinkCodeEmpty)

                links(7) = _links.Add(points(7), points(9), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
                links(8) = _links.Add(points(9), points(3), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
                links(9) = _links.Add(points(3), points(0), TrafficSeparator.LinkCodeEmpty)

            Else

                ' Without an intersection, the bottom centre point is projected from point 2 along
                ' the slope to the marked point and then dropped Inch6. With the fallback slope of
                ' 0 it sits Inch6 below point 2.
                Dim offsetByCalcSlope As Double = points(2).Elevation + offsetAdjusted * slope - Units.Inch6
                points(8) = _points.Add(halfWidth, offsetByCalcSlope, TrafficSeparator.PointCodeEmpty)
                ' Point 9 is the midpoint of points 2 and 6. For example, top points at offsets
                ' 0.75 and 7.25 put it at offset 4.0, halfway between their elevations.
                Dim pt9X As Double = (points(6).Offset - points(2).Offset) / 2
                Dim pt9Y As Double = (points(6).Elevation - points(2).Elevation) / 2
                points(9) = _points.Add(points(2).Offset + pt9X, points(2).Elevation + pt9Y, TrafficSeparator.PointCodeTOPC)

                'Add links connecting the points
                links(0) = _links.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(1) = _links.Add(points(1), points(2), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                ' In this branch the top goes straight from point 2 to point 6, and the datum
                ' passes through point 8. Only nine links are created.
                links(2) = _links.Add(points(2), points(6), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(3) = _links.Add(points(6), points(5), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(4) = _links.Add(points(5), points(4), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))
                links(5) = _links.Add(points(4), points(7), TrafficSeparator.LinkCodeEmpty)

                links(6) = _links.Add(points(7), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
                links(7) = _links.Add(points(8), points(3), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
                links(8) = _links.Add(points(3), points(0), TrafficSeparator.LinkCodeEmpty)
                ' The array was sized for ten links. Trimming it to indices 0 to 8 keeps the empty
                ' tenth slot out of the shape built from it.
                ReDim Preserve links(8)

            End If

            'Add shape connecting the links
            shape = _shapes.Add(links, FDOTSAUtilities.FormatCodes(shapeCode, ","))

        End If
    End Sub
End Class
