' Builds a Civil 3D corridor subassembly that draws a raised traffic separator cross-section as
' points, links and shapes. GetInputParametersImplement registers the size, marked point name and
' code parameters with defaults from TrafficSeparator, and DrawImplement reads them back under the
' same names, falling back to those defaults. In layout mode the width comes from the size
' parameter alone. Otherwise the width is measured from the alignment origin to a marked point,
' which also sets how far the right face rises or drops. Both modes trace the same eleven-point
' outline, close it into a separator shape, and add a second subgrade shape from four links across
' its lower part.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities

''' <summary>
''' Each override first calls the SATemplate implementation, so anything the base registers or draws
''' comes before this class's own parameters and geometry.
''' </summary>
Public Class Type4Option1
    Inherits SATemplate

    Protected Overrides Sub GetLogicalNamesImplement(corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
    End Sub

    ''' <summary>
    ''' The parameter names added here are the exact keys DrawImplement looks up; renaming one on
    ''' only one side silently switches drawing to the default value.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        Dim paramsLongCollection As ParamLongCollection = corridorState.ParamsLong
        Dim paramsStringCollection As ParamStringCollection = corridorState.ParamsString

        ' SeparatorSize is stored as a long but read into an Integer, and DrawImplement only gives
        ' it meaning for 0, 1 and 2.
        paramsLongCollection.Add("SeparatorSize", TrafficSeparator.SeparatorSize)
        paramsStringCollection.Add("MarkedPointName", TrafficSeparator.MarkedPointName)
        paramsStringCollection.Add("LinkCodeTop", TrafficSeparator.LinkCodeTop)
        paramsStringCollection.Add("LinkCodeDatum", TrafficSeparator.LinkCodeDatum)
        ' The key is ShapeCodeTrafficSeparator while its default comes from
        ' TrafficSeparator.ShapeCodeBarrier; DrawImplement reads the key and appends the same
        ' default.
        paramsStringCollection.Add("ShapeCodeTrafficSeparator", TrafficSeparator.ShapeCodeBarrier)
    End Sub

    Protected Overrides Sub GetOutputParametersImplement(corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
    End Sub

    ''' <summary>
    ''' Reads parameters, picks the separator dimensions, then builds the outline either with fixed
    ''' sizes (layout mode) or sized to a marked point measured from the alignment, adding the
    ''' separator shape and the subgrade shape.
    ''' </summary>
    Protected Overrides Sub DrawImplement(corridorState As CorridorState)
        MyBase.DrawImplement(corridorState)

        Dim paramsLongCollection As ParamLongCollection = corridorState.ParamsLong
        Dim paramsStringCollection As ParamStringCollection = corridorState.ParamsString
        Dim pointCollection_Template As PointCollection = corridorState.Points
        Dim linkCollection_Template As LinkCollection = corridorState.Links
        Dim shapeCollection_Template As ShapeCollection = corridorState.Shapes

        Dim separatorSize As Integer
        Dim markedPointName As String
        Dim linkCodeTop As String
        Dim linkCodeDatum As String
        Dim shapeCodeTrafficSeparator As String

        Try
            ' Value throws when the key is absent, so each read is wrapped and falls back to the
            ' TrafficSeparator default.
            separatorSize = paramsLongCollection.Value("SeparatorSize")
        Catch ex As Exception
            separatorSize = TrafficSeparator.SeparatorSize
        End Try

        Try
            ' A missing marked point name is the only parameter failure that stops drawing: the
            ' error is recorded and the Sub returns before any point, link or shape is added.
            markedPointName = paramsStringCollection.Value("MarkedPointName")
        Catch ex As Exception
            markedPointName = TrafficSeparator.MarkedPointName
            FDOTSAUtilities.RecordError(corridorState, CorridorError.FailedOperation, "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
            Exit Sub
        End Try

        Try
            ' The user code is prepended to the default, so a user value X yields "X," followed by
            ' the default; FormatCodes later splits on the comma so the link carries both codes,
            ' and on failure only the default is used.
            linkCodeTop = paramsStringCollection.Value("LinkCodeTop") & "," & TrafficSeparator.LinkCodeTop
        Catch ex As Exception
            linkCodeTop = TrafficSeparator.LinkCodeTop
        End Try

        Try
            linkCodeDatum = paramsStringCollection.Value("LinkCodeDatum") & "," & TrafficSeparator.LinkCodeDatum
        Catch ex As Exception
            linkCodeDatum = TrafficSeparator.LinkCodeDatum
        End Try

        Try
            shapeCodeTrafficSeparator = paramsStringCollection.Value("ShapeCodeTrafficSeparator") & "," & TrafficSeparator.ShapeCodeBarrier
        Catch ex As Exception
            shapeCodeTrafficSeparator = TrafficSeparator.ShapeCodeBarrier
        End Try

        Dim barrierHeightFact_Face As Double
        Dim barrierHeightFact_Nosing As Double

        ' Size picks the face-to-face width and the rise of the crown point: 0 gives Feet4 and
        ' QuarterInch, 1 gives Feet6 and HalfInch, 2 gives Feet8 plus Inch6 and ThreeQuarterInch;
        ' any other value leaves both Doubles at 0.
        If (separatorSize = 0) Then
            barrierHeightFact_Face = Units.Feet4
            barrierHeightFact_Nosing = Units.QuarterInch
        ElseIf (separatorSize = 1) Then
            barrierHeightFact_Face = Units.Feet6
            barrierHeightFact_Nosing = Units.HalfInch
        ElseIf (separatorSize = 2) Then
            barrierHeightFact_Face = Units.Feet8 + Units.Inch6
            barrierHeightFact_Nosing = Units.ThreeQuarterInch
        End If

        ' Arrays hold eleven points and eleven links for the outline, and four links for the
        ' subgrade shape.
        Dim points(0 To 10) As Autodesk.Civil.DatabaseServices.Point
        Dim links(0 To 10) As Autodesk.Civil.DatabaseServices.Link
        Dim links_shape(0 To 3) As Autodesk.Civil.DatabaseServices.Link
        ' ShapeCodeSubgrade is applied to the smaller shape built from the lower links.
        Dim shapeCodeTemplate As String = ShapeCodeSubgrade

        'Top
        If corridorState.Mode = CorridorMode.Layout Then      'Draw subassembly for layout view
            ' Left side steps +Inch2, +Inch6, -Inch2, -Inch6 in offset, which cancel, so points(4)
            ' sits directly below points(0) at points(3)'s elevation.
            points(0) = pointCollection_Template.Add(0, 0, PointCodeFACEL)                                     'Pt 1 (Face Left)
            points(1) = pointCollection_Template.Add(points(0).Offset + Units.Inch2, points(0).Elevation + Units.Inch6, PointCodeTOPL)                   'Pt 2
            points(2) = pointCollection_Template.Add(points(1).Offset + Units.Inch6, points(1).Elevation - Units.Inch5, PointCodeEmpty)
            points(3) = pointCollection_Template.Add(points(2).Offset - Units.Inch2, points(2).Elevation - Units.Inch7, PointCodeEmpty)
            points(4) = pointCollection_Template.Add(points(3).Offset - Units.Inch6, points(3).Elevation, PointCodeEmpty)
            ' Right face sits one full width from the left face; points(6) to points(9) mirror the
            ' left steps with offsets negated, so points(9) ends directly below points(5).
            points(5) = pointCollection_Template.Add(points(0).Offset + barrierHeightFact_Face, points(0).Elevation, PointCodeFACER)                       'Pt 6 (Face Right)
            points(6) = pointCollection_Template.Add(points(5).Offset - Units.Inch2, points(5).Elevation + Units.Inch6, PointCodeTOPR)                   'Pt 7
            points(7) = pointCollection_Template.Add(points(6).Offset - Units.Inch6, points(6).Elevation - Units.Inch5, PointCodeEmpty)
            points(8) = pointCollection_Template.Add(points(7).Offset + Units.Inch2, points(7).Elevation - Units.Inch7, PointCodeEmpty)
            points(9) = pointCollection_Template.Add(points(8).Offset + Units.Inch6, points(8).Elevation, PointCodeEmpty)
            ' Crown point is centred halfway across the width and raised by the nosing amount
            ' above the top-left point; for size 1 that is Feet6/2 across and HalfInch above
            ' points(1).
            points(10) = pointCollection_Template.Add(points(0).Offset + barrierHeightFact_Face / 2, points(1).Elevation + barrierHeightFact_Nosing, PointCodeTOPC)

            ' Links run once around the outline in order, Pt1 to Pt2 to Pt11 to Pt7 and back to
            ' Pt1, so the eleven links form one closed loop for the shape.
            links(0) = linkCollection_Template.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))              'Pt1-Pt2
            links(1) = linkCollection_Template.Add(points(1), points(10), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))             'Pt2-Pt11
            links(2) = linkCollection_Template.Add(points(10), points(6), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))             'Pt11-Pt7
            links(3) = linkCollection_Template.Add(points(6), points(5), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))              'Pt7-Pt6
            links(4) = linkCollection_Template.Add(points(5), points(9), LinkCodeEmpty)                                         'Pt6-Pt10
            links(5) = linkCollection_Template.Add(points(9), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))            'Pt10-9
            links(6) = linkCollection_Template.Add(points(8), points(7), LinkCodeEmpty)                                         'Pt9-Pt8
            links(7) = linkCollection_Template.Add(points(7), points(2), LinkCodeEmpty)                                         'Pt8-Pt3
            links(8) = linkCollection_Template.Add(points(2), points(3), LinkCodeEmpty)                                         'Pt3-Pt4
            links(9) = linkCollection_Template.Add(points(3), points(4), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))             'Pt4-Pt5
            links(10) = linkCollection_Template.Add(points(4), points(0), LinkCodeEmpty)                                        'Pt5-Pt1

            ' Shape uses all eleven outline links in loop order, carrying the user separator code
            ' plus the default.
            shapeCollection_Template.Add(links, FDOTSAUtilities.FormatCodes(shapeCodeTrafficSeparator, ","))

            'Shape code subgrade
            links_shape(0) = links(6)
            links_shape(1) = links(7)
            links_shape(2) = links(8)
            ' This extra link closes the subgrade polygon Pt9, Pt8, Pt3, Pt4 back to Pt9 using the
            ' three existing inner links.
            links_shape(3) = linkCollection_Template.Add(points(3), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
            shapeCollection_Template.Add(links_shape, FDOTSAUtilities.FormatCodes(shapeCodeTemplate, ","))

        Else                                                                                                      'Draw subassembly for alignment view
            Dim traffSepPoint As ParamPoint
            Dim station As Double
            Dim offset As Double
            Dim dz As Double

            Try
                ' Any failure from here to the end of the Try is swallowed, leaving the width from
                ' the size selection and dz at 0, so a flat separator is drawn instead.
                traffSepPoint = FDOTSAUtilities.GetMarkedPoint(markedPointName, corridorState)

                Dim thisDrawing As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
                Dim thisDrawingTm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = thisDrawing.TransactionManager
                Dim alignmentId As Autodesk.AutoCAD.DatabaseServices.ObjectId
                Dim referencePoint As PointInMem = New PointInMem

                ' Provides the alignment and the origin point the marked point is measured
                ' against.
                FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, alignmentId, referencePoint)
                Dim alignment As Alignment = thisDrawingTm.GetObject(alignmentId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False, True)

                ' StationOffset takes the marked point's Station and Offset values and returns a
                ' station and offset relative to the alignment through the ByRef arguments.
                alignment.StationOffset(traffSepPoint.Station, traffSepPoint.Offset, station, offset)
                ' Width is the horizontal gap from the origin to the marked point and dz its
                ' vertical difference; a marked point 6 units right and 0.5 units up gives a width
                ' of 6 and a right face 0.5 higher.
                Dim dx As Double = offset - referencePoint.Offset
                dz = traffSepPoint.Elevation - referencePoint.Elevation
                Dim nativeSlope As Double = dz / dx

                ' Measured width replaces the size-based width, so in this mode separatorSize only
                ' affects the width when the measurement fails.
                barrierHeightFact_Face = dx
            Catch ex As Exception

            End Try

            ' Left side repeats the layout geometry; only the right face differs, placed at the
            ' measured width and raised by dz.
            points(0) = pointCollection_Template.Add(0, 0, PointCodeFACEL)                                                                      'Pt 1 (Face Left)
            points(1) = pointCollection_Template.Add(points(0).Offset + Units.Inch2, points(0).Elevation + Units.Inch6, PointCodeTOPL)                                    'Pt 2
            points(2) = pointCollection_Template.Add(points(1).Offset + Units.Inch6, points(1).Elevation - Units.Inch5, PointCodeEmpty)
            points(3) = pointCollection_Template.Add(points(2).Offset - Units.Inch2, points(2).Elevation - Units.Inch7, PointCodeEmpty)
            points(4) = pointCollection_Template.Add(points(3).Offset - Units.Inch6, points(3).Elevation, PointCodeEmpty)
            points(5) = pointCollection_Template.Add(points(0).Offset + barrierHeightFact_Face, points(0).Elevation + dz, PointCodeFACER)                                    'Pt 6 (Face Right)
            points(6) = pointCollection_Template.Add(points(5).Offset - Units.Inch2, points(5).Elevation + Units.Inch6, PointCodeTOPR)                                    'Pt 7
            points(7) = pointCollection_Template.Add(points(6).Offset - Units.Inch6, points(6).Elevation - Units.Inch5, PointCodeEmpty)
            points(8) = pointCollection_Template.Add(points(7).Offset + Units.Inch2, points(7).Elevation - Units.Inch7, PointCodeEmpty)
            points(9) = pointCollection_Template.Add(points(8).Offset + Units.Inch6, points(8).Elevation, PointCodeEmpty)

            'Define points
            Dim pointSlope1 As Double = 0.02
            Dim pointSlope2 As Double = 1
            Dim pointSlope3 As Double = -1
            ' Switch offset is one unit beyond the measured width and is handed to the
            ' intersection helper together with the slopes.
            Dim pointSwitchOffset As Double = barrierHeightFact_Face + 1
            Dim nointSwitch As Boolean = False
            ' Lines through the top-left point at slopes 0.02 and 1 and the top-right point at
            ' slopes 0.02 and -1 are intersected to find a crown position; nointSwitch, starting
            ' False, is read afterwards to pick the outline.
            Dim pointCenter As Autodesk.AutoCAD.Geometry.Point2d = FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(
                points(1).Offset, points(1).Elevation, pointSlope1, pointSlope2,
                points(6).Offset, points(6).Elevation, pointSlope1, pointSlope3,
                pointSwitchOffset, nointSwitch)

            ' When the switch is set the computed intersection becomes the crown point and the top
            ' runs Pt2 to Pt11 to Pt7 as in layout view, giving eleven links.
            If nointSwitch Then
                points(10) = pointCollection_Template.Add(pointCenter.X, pointCenter.Y, PointCodeTOPC)                                    'Pt 11

                links(0) = linkCollection_Template.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))              'Pt1-Pt2
                links(1) = linkCollection_Template.Add(points(1), points(10), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))             'Pt2-Pt11
                links(2) = linkCollection_Template.Add(points(10), points(6), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))             'Pt11-Pt7
                links(3) = linkCollection_Template.Add(points(6), points(5), LinkCodeEmpty)              'Pt7-Pt6
                links(4) = linkCollection_Template.Add(points(5), points(9), LinkCodeEmpty)                                          'Pt6-Pt10
                links(5) = linkCollection_Template.Add(points(9), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))            'Pt10-9
                links(6) = linkCollection_Template.Add(points(8), points(7), LinkCodeEmpty)                                          'Pt9-Pt8
                links(7) = linkCollection_Template.Add(points(7), points(2), LinkCodeEmpty)                                          'Pt8-Pt3
                links(8) = linkCollection_Template.Add(points(2), points(3), LinkCodeEmpty)                                          'Pt3-Pt4
                links(9) = linkCollection_Template.Add(points(3), points(4), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))             'Pt4-Pt5
                links(10) = linkCollection_Template.Add(points(4), points(0), LinkCodeEmpty)                                         'Pt5-Pt1


                'Shape code subgrade
                links_shape(0) = links(6)
                links_shape(1) = links(7)
                links_shape(2) = links(8)
                links_shape(3) = linkCollection_Template.Add(points(3), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
            Else
                ' Otherwise the crown point is the midpoint of Pt2 and Pt7, and the top is a
                ' single link from Pt2 to Pt7, so only ten links are added and Pt11 is left
                ' unlinked.
                Dim pointOffset As Double = (points(6).Offset - points(1).Offset) / 2
                Dim pointElevation As Double = (points(6).Elevation - points(1).Elevation) / 2
                points(10) = pointCollection_Template.Add(points(1).Offset + pointOffset, points(1).Elevation + pointElevation, PointCodeTOPC)                                    'Pt 11

                links(0) = linkCollection_Template.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))              'Pt1-Pt2
                links(1) = linkCollection_Template.Add(points(1), points(6), FDOTSAUtilities.FormatCodes(linkCodeTop, ","))              'Pt2-Pt7
                links(2) = linkCollection_Template.Add(points(6), points(5), LinkCodeEmpty)               'Pt7-Pt6
                links(3) = linkCollection_Template.Add(points(5), points(9), LinkCodeEmpty)                                          'Pt6-Pt10
                links(4) = linkCollection_Template.Add(points(9), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))             'Pt10-9
                links(5) = linkCollection_Template.Add(points(8), points(7), LinkCodeEmpty)                                          'Pt9-Pt8
                links(6) = linkCollection_Template.Add(points(7), points(2), LinkCodeEmpty)                                          'Pt8-Pt3
                links(7) = linkCollection_Template.Add(points(2), points(3), LinkCodeEmpty)                                          'Pt3-Pt4
                links(8) = linkCollection_Template.Add(points(3), points(4), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))             'Pt4-Pt5
                links(9) = linkCollection_Template.Add(points(4), points(0), LinkCodeEmpty)                                          'Pt5-Pt1
                ' Trimming the array to ten entries keeps the unused eleventh slot, still Nothing,
                ' out of the separator shape added below.
                ReDim Preserve links(9)

                'Shape code subgrade
                links_shape(0) = links(5)
                ' Indices here are one lower than in the other branch because one top link is
                ' missing, so links(5) to links(7) are still the Pt9-Pt8, Pt8-Pt3 and Pt3-Pt4
                ' links.
                links_shape(1) = links(6)
                links_shape(2) = links(7)
                links_shape(3) = linkCollection_Template.Add(points(3), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatum, ","))
            End If

            ' Separator shape takes whichever link array the branch filled, eleven links with the
            ' crown point or ten without it.
            shapeCollection_Template.Add(links, FDOTSAUtilities.FormatCodes(shapeCodeTrafficSeparator, ","))

            ' Subgrade shape is added last in both branches from the same four-link polygon closed
            ' by the Pt4-Pt9 link.
            shapeCollection_Template.Add(links_shape, FDOTSAUtilities.FormatCodes(shapeCodeTemplate, ","))

        End If

    End Sub
End Class
