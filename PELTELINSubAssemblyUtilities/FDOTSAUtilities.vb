Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Helpers the subassemblies share: codes, errors, the origin and the baseline, targets, surfaces, marked points,
''' superelevation and measures of links and shapes. Alignments and surfaces are opened in the corridor's transaction.
''' Scan (drawing linework crossing the section) and the signed offset to a target come from PELTELINUtilities, the file of
''' 051 built here.
''' </summary>
Public Class FDOTSAUtilities
    Inherits PELTELINUtilities

    ''' <summary>
    ''' Splits a list of codes on the separator, trims each, and drops empty ones and repeats (the first stays):
    ''' "Top, TopCurb,,Top" gives Top and TopCurb.
    ''' </summary>
    Public Shared Function FormatCodes(codes As String, separator As String) As String()
        Dim result As New List(Of String)
        For Each part As String In If(codes, String.Empty).Split(New String() {separator}, StringSplitOptions.None)
            Dim code As String = part.Trim()
            If code.Length > 0 AndAlso Not result.Contains(code) Then result.Add(code)
        Next
        Return result.ToArray()
    End Function

    Public Shared Sub RecordError(corridorState As CorridorState, code As CorridorError, message As String, source As String)
        corridorState.RecordError(code, CorridorErrorLevel.Error, message, source, True)
    End Sub

    Public Shared Sub RecordWarning(corridorState As CorridorState, code As CorridorError, message As String, source As String)
        corridorState.RecordError(code, CorridorErrorLevel.Warning, message, source, True)
    End Sub

    ''' <summary>The baseline and the subassembly's origin: station, offset from the baseline and absolute elevation.</summary>
    Public Shared Sub GetAlignmentAndOrigin(corridorState As CorridorState, ByRef alignmentId As ObjectId, ByRef origin As PointInMem)
        alignmentId = corridorState.CurrentAlignmentId
        If origin Is Nothing Then origin = New PointInMem
        origin.Station = corridorState.CurrentStation
        origin.Offset = corridorState.CurrentOffset
        origin.Elevation = corridorState.CurrentElevation
    End Sub

    ''' <summary>
    ''' The target's signed offset from this alignment at the station (+ right, - left), on the given side, and the plan
    ''' point on the target. False when the target can't be found there.
    ''' </summary>
    Public Shared Function CalcAlignmentOffsetToThisAlignment(alignmentId As ObjectId, station As Double, target As WidthOffsetTarget,
                                                              side As AlignmentSide, ByRef offset As Double, ByRef x As Double, ByRef y As Double) As Boolean
        Return CalcSignedAlignmentOffsetToThisAlignment(alignmentId, station, target, side, offset, x, y)
    End Function

    ''' <summary>As above, on either side: the nearest crossing.</summary>
    Public Shared Function CalcAlignmentOffsetToThisAlignment(alignmentId As ObjectId, station As Double, target As WidthOffsetTarget,
                                                              ByRef offset As Double, ByRef x As Double, ByRef y As Double) As Boolean
        Return CalcAlignmentOffsetToThisAlignment(alignmentId, station, target, AlignmentSide.Both, offset, x, y)
    End Function

    ''' <summary>The surface's elevation at the station and offset of the alignment; left as it was when there is none.</summary>
    Public Shared Sub CalcElevationOnSurface(surfaceId As ObjectId, alignmentId As ObjectId, station As Double, offset As Double, ByRef elevation As Double)
        Try
            Dim alignment As Alignment = alignmentId.GetObject(OpenMode.ForRead)
            Dim surface As Surface = surfaceId.GetObject(OpenMode.ForRead)
            Dim x, y As Double
            alignment.PointLocation(station, offset, x, y)
            elevation = surface.FindElevationAtXY(x, y)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' A marked point of the corridor by name. Its plan X and Y ride in Station and Offset, as the callers read them
    ''' (Alignment.StationOffset(point.Station, point.Offset, ...)), with its elevation. Throws when there is none.
    ''' </summary>
    Public Shared Function GetMarkedPoint(name As String, corridorState As CorridorState) As ParamPoint
        Dim x, y, z As Double
        If Not corridorState.GetMarkedPoint(name, x, y, z) Then Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.KeyNotFound, "no marked point named " & name)
        Return New ParamPoint(x, y, z)
    End Function

    ''' <summary>
    ''' Where a line from point 1 running in direction 1 (+1 to greater offsets, -1 to smaller) at slope 1 meets a line
    ''' from point 2 running in direction 2 at slope 2, each at most maxRun long. found is False (and the origin is
    ''' returned) when they don't meet within those runs.
    ''' </summary>
    Public Shared Function GetIntersectionOf_Point1Slope1_Point2Slope2(x1 As Double, y1 As Double, slope1 As Double, direction1 As Double,
                                                                       x2 As Double, y2 As Double, slope2 As Double, direction2 As Double,
                                                                       maxRun As Double, ByRef found As Boolean) As Point2d
        found = False
        Dim den As Double = direction1 * slope2 - direction2 * slope1
        ' Runs t (from point 1) and u (from point 2): x1 + d1 t = x2 + d2 u, y1 + s1 t = y2 + s2 u.
        If Math.Abs(den) < 0.000000001 Then Return Point2d.Origin
        Dim t As Double = ((x2 - x1) * slope2 - (y2 - y1) * direction2) / den
        Dim u As Double = ((x2 - x1) * slope1 - (y2 - y1) * direction1) / den
        If t < 0 OrElse u < 0 OrElse t > maxRun OrElse u > maxRun Then Return Point2d.Origin
        found = True
        Return New Point2d(x1 + direction1 * t, y1 + slope1 * t)
    End Function

    ''' <summary>
    ''' The alignment's superelevation cross slope at the current station for one side (1 left, else right). The type's
    ''' tens digit picks lane (1) or shoulder (2), its units digit inside (1) or outside (2): 12 is the outside lane.
    ''' Throws for other types, or when the alignment has no superelevation there.
    ''' </summary>
    Public Shared Function GetSuperElevation(corridorState As CorridorState, alignment As Alignment, side As Integer, superElevationType As Integer) As Double
        Dim lane As Boolean = superElevationType \ 10 = 1
        Dim inside As Boolean = superElevationType Mod 10 = 1
        If superElevationType \ 10 < 1 OrElse superElevationType \ 10 > 2 OrElse superElevationType Mod 10 < 1 OrElse superElevationType Mod 10 > 2 Then
            Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "unknown superelevation type " & superElevationType)
        End If
        Dim segment As SuperelevationCrossSegmentType
        If side = 1 Then
            segment = If(lane, If(inside, SuperelevationCrossSegmentType.LeftInLaneCrossSlope, SuperelevationCrossSegmentType.LeftOutLaneCrossSlope),
                               If(inside, SuperelevationCrossSegmentType.LeftInShoulderCrossSlope, SuperelevationCrossSegmentType.LeftOutShoulderCrossSlope))
        Else
            segment = If(lane, If(inside, SuperelevationCrossSegmentType.RightInLaneCrossSlope, SuperelevationCrossSegmentType.RightOutLaneCrossSlope),
                               If(inside, SuperelevationCrossSegmentType.RightInShoulderCrossSlope, SuperelevationCrossSegmentType.RightOutShoulderCrossSlope))
        End If
        Return alignment.GetCrossSlopeAtStation(corridorState.CurrentStation, segment, True)
    End Function

    ''' <summary>An offset measured from the subassembly's origin, as an offset from the baseline.</summary>
    Public Shared Function AdjustOffset(corridorState As CorridorState, offset As Double) As Double
        Return corridorState.CurrentOffset + offset
    End Function

    ''' <summary>The Civil 3D release the corridor runs in, as "R" and its year.</summary>
    Public Shared Function GetVersion(corridorState As CorridorState) As String
        Return "R" & GetVersionInt(corridorState)
    End Function

    ''' <summary>The year of the Civil 3D release the corridor runs in.</summary>
    Public Shared Function GetVersionInt(corridorState As CorridorState) As Integer
        Return corridorState.GetType().Assembly.GetName().Version.Major
    End Function

    ''' <summary>Length of a link along its points.</summary>
    Public Shared Function LinkLength(link As Link) As Double
        Dim length As Double = 0
        For i As Integer = 1 To link.Points.Length - 1
            length += Math.Sqrt((link.Points(i).Offset - link.Points(i - 1).Offset) ^ 2 + (link.Points(i).Elevation - link.Points(i - 1).Elevation) ^ 2)
        Next
        Return length
    End Function

    ''' <summary>Rise over run from the link's first to its last point, outward: mirrored for side 1 (left).</summary>
    Public Shared Function LinkSlope(link As Link, side As Integer) As Double
        Dim first As IPoint = link.Points(0), last As IPoint = link.Points(link.Points.Length - 1)
        Dim slope As Double = (last.Elevation - first.Elevation) / (last.Offset - first.Offset)
        Return If(side = 1, -slope, slope)
    End Function

    ''' <summary>Area inside a shape's links, taken in their order around it.</summary>
    Public Shared Function ShapeArea(shape As Shape) As Double
        Dim twice As Double = 0
        For Each link As Link In shape.Links
            For i As Integer = 1 To link.Points.Length - 1
                twice += link.Points(i - 1).Offset * link.Points(i).Elevation - link.Points(i).Offset * link.Points(i - 1).Elevation
            Next
        Next
        Return Math.Abs(twice) / 2
    End Function

    ''' <summary>Takes back everything the subassembly drew at this station.</summary>
    Public Shared Sub RemovePointsLinksShapes(points As PointCollection, links As LinkCollection, shapes As ShapeCollection)
        shapes.Clear()
        links.Clear()
        points.Clear()
    End Sub

    Public Shared Function DegreesToRadians(degrees As Double) As Double
        Return degrees * Math.PI / 180
    End Function

    ''' <summary>A station as stations of 100 and the rest: 1234.5 with 2 digits gives "12+34.50".</summary>
    Public Shared Function ConvertStationValueToString(ByRef station As Double, digits As Integer) As String
        Dim rounded As Double = Math.Round(Math.Abs(station), digits)
        Dim hundreds As Double = Math.Floor(rounded / 100)
        Dim rest As String = (rounded - hundreds * 100).ToString("F" & digits, Globalization.CultureInfo.InvariantCulture)
        If rest.IndexOf("."c) = 1 OrElse rest.Length = 1 Then rest = "0" & rest
        Return If(station < 0, "-", "") & hundreds.ToString(Globalization.CultureInfo.InvariantCulture) & "+" & rest
    End Function

End Class
