' Builds a corridor subassembly that draws a traffic separator in cross-section. The separator is
' a closed top shape, with an optional pavement shape and an optional base shape stacked beneath
' it. GetInputParametersImplement registers the parameters with defaults from TrafficSeparator,
' and DrawImplement reads them back from the CorridorState collections, falling back to the same
' defaults. In Layout mode the width comes from SeparatorSize; in other modes it stretches from
' the origin to a marked point located through the baseline alignment. Each lower layer reuses the
' bottom points and bottom link of the layer above it, so adjacent shapes share an edge.
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.Colors
Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Each parameter override calls the SATemplate implementation first, and only the input override
''' adds anything of its own; DrawImplement does not call the base at all.
''' </summary>
Public Class Type1Option2
    Inherits SATemplate


    ''' <summary>
    ''' Contributes nothing beyond the base implementation's logical names.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
    End Sub


    ''' <summary>
    ''' Registers each input under the same key that DrawImplement later reads, with the
    ''' TrafficSeparator value as default. A key renamed here must be renamed there too, or the draw
    ''' silently falls back to the default (or, for MarkedPointName, aborts).
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim pl As ParamLongCollection = corridorState.ParamsLong
        Dim pd As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ps As ParamStringCollection = corridorState.ParamsString
        ' SeparatorSize only has meaning as 0, 1 or 2; DrawImplement maps those to a width and a
        ' crown height and leaves both at zero for anything else.
        pl.Add("SeparatorSize", TrafficSeparator.SeparatorSize)
        pd.Add("FrictionCourseDepth", TrafficSeparator.FrictionCourseDepth)
        pd.Add("PavementDepth", TrafficSeparator.PavementDepth)
        pd.Add("BaseDepth", TrafficSeparator.BaseDepth)
        ' Names the marked point that DrawImplement looks up outside Layout mode; if it cannot be
        ' read the draw stops in every mode.
        ps.Add("MarkedPointName", TrafficSeparator.MarkedPointName)
        ps.Add("LinkCodeTop", TrafficSeparator.LinkCodeTop)
        ps.Add("LinkCodeDatum", TrafficSeparator.LinkCodeDatum)
        ' The key is ShapeCodeTrafficSeparator but its default is
        ' TrafficSeparator.ShapeCodeBarrier; DrawImplement appends that same constant to whatever
        ' the user enters.
        ps.Add("ShapeCodeTrafficSeparator", TrafficSeparator.ShapeCodeBarrier)
    End Sub


    ''' <summary>
    ''' Declares no outputs beyond those of the base.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)
    End Sub


    ''' <summary>
    ''' Reads every input, picks the width, then adds points, links and shapes to the corridor state
    ''' in a fixed order: top loop, then pavement, then base, each only when its depth is positive.
    ''' Links are added head-to-tail around each loop and the whole array is handed to shps.Add, so
    ''' the array order traces the shape outline.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        Dim pl As ParamLongCollection = corridorState.ParamsLong
        Dim pd As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ps As ParamStringCollection = corridorState.ParamsString
        Dim pts As PointCollection = corridorState.Points
        Dim lks As LinkCollection = corridorState.Links
        Dim shps As ShapeCollection = corridorState.Shapes

        'Get the input values and if they are not defined, set values to the default
        'When running parameters defined within GroupPlot or DefinionShape, Try/Catch is required
        'When running parameters defined within Subassembly Composer, those can be called directly
        Dim iSeparatorSize As Integer
        Try
            ' A missing SeparatorSize falls back to the registered default instead of stopping the
            ' draw; the three depths below behave the same way.
            iSeparatorSize = pl.Value("SeparatorSize")
        Catch ex As Exception
            iSeparatorSize = TrafficSeparator.SeparatorSize
        End Try
        Dim FrictionCourseDepth As Double
        Try
            FrictionCourseDepth = pd.Value("FrictionCourseDepth")
        Catch ex As Exception
            FrictionCourseDepth = TrafficSeparator.FrictionCourseDepth
        End Try
        ' Depths are not range-checked: a PavementDepth at or below zero suppresses both lower
        ' layers, while a BaseDepth at or below zero suppresses only the base.
        Dim PavementDepth As Double
        Try
            PavementDepth = pd.Value("PavementDepth")
        Catch ex As Exception
            PavementDepth = TrafficSeparator.PavementDepth
        End Try
        Dim BaseDepth As Double
        Try
            BaseDepth = pd.Value("BaseDepth")
        Catch ex As Exception
            BaseDepth = TrafficSeparator.BaseDepth
        End Try
        Dim MarkedPointName As String
        ' Unlike the other inputs, a missing marked point name is fatal. The error is recorded and
        ' the method returns before any geometry is added, even in Layout mode, which never uses
        ' the marked point.
        Try
            MarkedPointName = ps.Value("MarkedPointName")
        Catch ex As Exception
            MarkedPointName = TrafficSeparator.MarkedPointName
            RecordError(corridorState, CType(-2147221478, CorridorError), "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
            Return
        End Try
        Dim LinkCodeTop As String
        Try
            ' The user code is placed before the default so the default is always carried:
            ' entering A gives "A," followed by TrafficSeparator.LinkCodeTop. When the lookup
            ' throws, only the default is used. The string is later passed to FormatCodes with ","
            ' as separator.
            LinkCodeTop = ps.Value("LinkCodeTop") + "," + TrafficSeparator.LinkCodeTop
        Catch ex As Exception
            LinkCodeTop = TrafficSeparator.LinkCodeTop
        End Try
        Dim LinkCodeDatum As String
        Try
            ' Same pattern as the top code; the datum code ends up only on the bottom edge of
            ' whichever layer is lowest.
            LinkCodeDatum = ps.Value("LinkCodeDatum") + "," + TrafficSeparator.LinkCodeDatum
        Catch ex As Exception
            LinkCodeDatum = TrafficSeparator.LinkCodeDatum
        End Try
        Dim ShapeCodeTrafficSeparator As String
        Try
            ' Same pattern, with the barrier shape code as the fixed part.
            ShapeCodeTrafficSeparator = ps.Value("ShapeCodeTrafficSeparator") + "," + TrafficSeparator.ShapeCodeBarrier
        Catch ex As Exception
            ShapeCodeTrafficSeparator = TrafficSeparator.ShapeCodeBarrier
        End Try

        'depending on the value of iSeparatorSize, set the height and width of the primary rectangle
        Dim dSeparatorWidth As Double
        Dim dSecondRectHeight As Double
        ' Only sizes 0, 1 and 2 assign values. For any other size both variables keep their Double
        ' default of zero, which in Layout mode puts point 4 on top of point 0 and the crown level
        ' with point 2.
        If iSeparatorSize = 0 Then
            dSeparatorWidth = Units.Feet4
            dSecondRectHeight = Units.QuarterInch
        ElseIf iSeparatorSize = 1 Then
            dSeparatorWidth = Units.Feet6
            dSecondRectHeight = Units.HalfInch
        ElseIf iSeparatorSize = 2 Then
            dSeparatorWidth = Units.Feet8 + Units.Inch6
            dSecondRectHeight = Units.ThreeQuarterInch
        End If

        'Declare the Point, Link, Shape arrays to store the respective values returned from the Points, Links, Shape subassemblies
        Dim pTemplateTraffic_Barrier_Top(8) As Point
        Dim lTemplateTraffic_Barrier_Top(8) As Link
        Dim pTrafficSeparatorPavement(3) As Point
        Dim lTrafficSeparatorPavement(3) As Link
        ' Pavement and base shape codes come straight from TrafficSeparator and, unlike the top
        ' shape code, have no parameter to extend them.
        Dim TrafficSeparatorPavementShapeCode As String = TrafficSeparator.ShapeCodePavement
        Dim pTrafficSeparatorBase(3) As Point
        Dim lTrafficSeparatorBase(3) As Link
        Dim TrafficSeparatorBaseShapeCode As String = TrafficSeparator.ShapeCodeBase

        ' Layout mode draws the fixed-size template from SeparatorSize. Every other mode stretches it
        ' to the marked point and may crown the top.
        If corridorState.Mode = CorridorMode.Layout Then

            ' Left edge: point 0 is the origin, point 1 rises Units.Inch2 above it, point 2 is a
            ' further Units.Inch3 up and Units.Inch9 in, and point 3 sits FrictionCourseDepth
            ' below point 0.
            pTemplateTraffic_Barrier_Top(0) = pts.Add(0, 0, TrafficSeparator.PointCodeEmpty)
            pTemplateTraffic_Barrier_Top(1) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset, pTemplateTraffic_Barrier_Top(0).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACEL)
            pTemplateTraffic_Barrier_Top(2) = pts.Add(pTemplateTraffic_Barrier_Top(1).Offset + Units.Inch9, pTemplateTraffic_Barrier_Top(1).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPL) 'point add
            pTemplateTraffic_Barrier_Top(3) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset, pTemplateTraffic_Barrier_Top(0).Elevation - FrictionCourseDepth, TrafficSeparator.PointCodeEmpty)
            ' The right edge mirrors the left at dSeparatorWidth: point 4 is level with 0, points
            ' 5 to 7 copy the rises of 1 to 3, and point 6 steps Units.Inch9 back toward the
            ' center.
            pTemplateTraffic_Barrier_Top(4) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset + dSeparatorWidth, pTemplateTraffic_Barrier_Top(0).Elevation, TrafficSeparator.PointCodeEmpty)
            pTemplateTraffic_Barrier_Top(5) = pts.Add(pTemplateTraffic_Barrier_Top(4).Offset, pTemplateTraffic_Barrier_Top(4).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACER)
            pTemplateTraffic_Barrier_Top(6) = pts.Add(pTemplateTraffic_Barrier_Top(5).Offset - Units.Inch9, pTemplateTraffic_Barrier_Top(5).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPR) 'point add
            pTemplateTraffic_Barrier_Top(7) = pts.Add(pTemplateTraffic_Barrier_Top(4).Offset, pTemplateTraffic_Barrier_Top(4).Elevation - FrictionCourseDepth, TrafficSeparator.PointCodeEmpty)
            ' The crown point sits at mid-width, dSecondRectHeight above point 2, so the top rises
            ' from both insets to a peak; for size 1 it is Units.HalfInch above point 2.
            pTemplateTraffic_Barrier_Top(8) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset + dSeparatorWidth / 2, pTemplateTraffic_Barrier_Top(2).Elevation + dSecondRectHeight, TrafficSeparator.PointCodeTOPC) 'top center point

            ' The loop runs through points 0, 1, 2, 8, 6, 5, 4, 7, 3 and back to 0; the first six
            ' links cover the faces and top and carry the top link codes.
            lTemplateTraffic_Barrier_Top(0) = lks.Add(pTemplateTraffic_Barrier_Top(0), pTemplateTraffic_Barrier_Top(1), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            lTemplateTraffic_Barrier_Top(1) = lks.Add(pTemplateTraffic_Barrier_Top(1), pTemplateTraffic_Barrier_Top(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            lTemplateTraffic_Barrier_Top(2) = lks.Add(pTemplateTraffic_Barrier_Top(2), pTemplateTraffic_Barrier_Top(8), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            lTemplateTraffic_Barrier_Top(3) = lks.Add(pTemplateTraffic_Barrier_Top(8), pTemplateTraffic_Barrier_Top(6), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            lTemplateTraffic_Barrier_Top(4) = lks.Add(pTemplateTraffic_Barrier_Top(6), pTemplateTraffic_Barrier_Top(5), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            lTemplateTraffic_Barrier_Top(5) = lks.Add(pTemplateTraffic_Barrier_Top(5), pTemplateTraffic_Barrier_Top(4), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            lTemplateTraffic_Barrier_Top(6) = lks.Add(pTemplateTraffic_Barrier_Top(4), pTemplateTraffic_Barrier_Top(7), TrafficSeparator.LinkCodeEmpty)
            ' The friction course bottom gets the datum code only when no pavement follows;
            ' otherwise this link becomes the shared top edge of the pavement shape.
            If PavementDepth <= 0 Then
                lTemplateTraffic_Barrier_Top(7) = lks.Add(pTemplateTraffic_Barrier_Top(7), pTemplateTraffic_Barrier_Top(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
            Else
                lTemplateTraffic_Barrier_Top(7) = lks.Add(pTemplateTraffic_Barrier_Top(7), pTemplateTraffic_Barrier_Top(3), TrafficSeparator.LinkCodeEmpty)
            End If
            ' This closing link fills the ninth and last slot of the array.
            lTemplateTraffic_Barrier_Top(8) = lks.Add(pTemplateTraffic_Barrier_Top(3), pTemplateTraffic_Barrier_Top(0), TrafficSeparator.LinkCodeEmpty)

            ' All nine links form one shape, tagged with the user shape code plus the barrier
            ' code.
            shps.Add(lTemplateTraffic_Barrier_Top, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(ShapeCodeTrafficSeparator, ",")) 'shape for the top portion of traffic separator

            If PavementDepth > 0 Then
                ' The pavement reuses points 3 and 7 instead of adding new ones, so its top
                ' corners coincide exactly with the friction course bottom.
                pTrafficSeparatorPavement(0) = pTemplateTraffic_Barrier_Top(3)
                pTrafficSeparatorPavement(1) = pTemplateTraffic_Barrier_Top(7)
                pTrafficSeparatorPavement(2) = pts.Add(pTrafficSeparatorPavement(0).Offset, pTrafficSeparatorPavement(0).Elevation - PavementDepth, TrafficSeparator.PointCodeEmpty)
                pTrafficSeparatorPavement(3) = pts.Add(pTrafficSeparatorPavement(1).Offset, pTrafficSeparatorPavement(1).Elevation - PavementDepth, TrafficSeparator.PointCodeEmpty)

                ' Link 7 (point 7 to point 3) becomes the pavement's top edge, so both shapes
                ' reference one link; the loop then goes down the left, across the new bottom, and
                ' back up to point 7.
                lTrafficSeparatorPavement(0) = lTemplateTraffic_Barrier_Top(7) 'cl
                lTrafficSeparatorPavement(1) = lks.Add(pTrafficSeparatorPavement(0), pTrafficSeparatorPavement(2), TrafficSeparator.LinkCodeEmpty)
                ' Same datum rule one level down: the pavement bottom is the datum only when no
                ' base follows.
                If BaseDepth <= 0 Then
                    lTrafficSeparatorPavement(2) = lks.Add(pTrafficSeparatorPavement(2), pTrafficSeparatorPavement(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Else
                    lTrafficSeparatorPavement(2) = lks.Add(pTrafficSeparatorPavement(2), pTrafficSeparatorPavement(3), TrafficSeparator.LinkCodeEmpty)
                End If
                ' Closes the pavement loop up the right side to point 7.
                lTrafficSeparatorPavement(3) = lks.Add(pTrafficSeparatorPavement(3), pTrafficSeparatorPavement(1), TrafficSeparator.LinkCodeEmpty)

                shps.Add(lTrafficSeparatorPavement, TrafficSeparatorPavementShapeCode)

                ' Nested inside the pavement block, so a positive BaseDepth has no effect when
                ' PavementDepth is zero or negative.
                If BaseDepth > 0 Then
                    pTrafficSeparatorBase(0) = pTrafficSeparatorPavement(2)
                    pTrafficSeparatorBase(1) = pTrafficSeparatorPavement(3)
                    pTrafficSeparatorBase(2) = pts.Add(pTrafficSeparatorBase(0).Offset, pTrafficSeparatorBase(0).Elevation - BaseDepth, TrafficSeparator.PointCodeEmpty)
                    pTrafficSeparatorBase(3) = pts.Add(pTrafficSeparatorBase(1).Offset, pTrafficSeparatorBase(1).Elevation - BaseDepth, TrafficSeparator.PointCodeEmpty)

                    ' The pavement bottom link is shared as the base's top edge; the loop
                    ' continues down the right, across the bottom, and up the left.
                    lTrafficSeparatorBase(0) = lTrafficSeparatorPavement(2)
                    lTrafficSeparatorBase(1) = lks.Add(pTrafficSeparatorBase(1), pTrafficSeparatorBase(3), TrafficSeparator.LinkCodeEmpty)
                    ' When drawn, the base bottom is always the lowest edge and so always takes
                    ' the datum code.
                    lTrafficSeparatorBase(2) = lks.Add(pTrafficSeparatorBase(3), pTrafficSeparatorBase(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                    lTrafficSeparatorBase(3) = lks.Add(pTrafficSeparatorBase(2), pTrafficSeparatorBase(0), TrafficSeparator.LinkCodeEmpty)

                    shps.Add(lTrafficSeparatorBase, TrafficSeparatorBaseShapeCode)
                End If
            End If
        Else

            ' These stay zero unless the marked point lookup below completes, and they decide both
            ' the width and the rise of the right side.
            Dim StHoriz, OsHoriz, OsPointHoriz, ElPointHoriz, SlopeLine As Double
            ' Any exception here is swallowed. The point, alignment and station-offset lookups all
            ' come before ElPointHoriz and dSeparatorWidth are assigned, so on failure the right
            ' side stays level and the width is the SeparatorSize width chosen above.
            Try
                ' Read the marked point data
                Dim pMarkedPoint As ParamPoint = GetMarkedPoint(MarkedPointName, corridorState)

                'get the plan data
                Dim dbCurr As Database = HostApplicationServices.WorkingDatabase
                ' The alignment is opened through the working database's transaction manager,
                ' using the id that GetAlignmentAndOrigin fills in.
                Dim trans As Autodesk.AutoCAD.DatabaseServices.TransactionManager = dbCurr.TransactionManager
                Dim oID_Align As ObjectId

                'get the alignment id and the origin
                Dim poin As New PointInMem
                ' poin receives the baseline origin's offset and elevation, which are subtracted
                ' below to make the marked point relative to this subassembly's origin.
                GetAlignmentAndOrigin(corridorState, oID_Align, poin)
                ' Opened for read; the last two arguments are openErased False and
                ' forceOpenOnLockedLayer True.
                Dim alig As Alignment = trans.GetObject(oID_Align, OpenMode.ForRead, False, True)

                'get the station and offset of the marked point
                alig.StationOffset(pMarkedPoint.Station, pMarkedPoint.Offset, StHoriz, OsHoriz)

                'get the offset of the marked point relative to the station baseline
                OsPointHoriz = OsHoriz - poin.Offset

                'get the elevation of the marked point relative to the profile baseline
                ElPointHoriz = pMarkedPoint.Elevation - poin.Elevation

                'get the slope of the line from center profile baseline to the marked point elevation and offset
                SlopeLine = ElPointHoriz / OsPointHoriz

                ' The separator spans from the origin to the marked point. With an origin offset
                ' of 10 and a marked offset of 16 the width is 6, and with elevations 100 and
                ' 100.3 the right side rises 0.3. A marked offset on the other side of the origin
                ' gives a negative width, placing point 4 on the opposite side of point 0.
                dSeparatorWidth = OsPointHoriz

            Catch ex As Exception

            End Try

            ' Points 0 to 7 repeat the Layout construction, except that point 4, and with it
            ' points 5, 6 and 7, is raised by ElPointHoriz.
            pTemplateTraffic_Barrier_Top(0) = pts.Add(0, 0, TrafficSeparator.PointCodeEmpty)
            pTemplateTraffic_Barrier_Top(1) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset, pTemplateTraffic_Barrier_Top(0).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACEL)
            pTemplateTraffic_Barrier_Top(2) = pts.Add(pTemplateTraffic_Barrier_Top(1).Offset + Units.Inch9, pTemplateTraffic_Barrier_Top(1).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPL) 'point add
            pTemplateTraffic_Barrier_Top(3) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset, pTemplateTraffic_Barrier_Top(0).Elevation - FrictionCourseDepth, TrafficSeparator.PointCodeEmpty)
            ' The right edge takes the marked point's relative elevation, so the top can slope
            ' from left to right.
            pTemplateTraffic_Barrier_Top(4) = pts.Add(pTemplateTraffic_Barrier_Top(0).Offset + dSeparatorWidth, pTemplateTraffic_Barrier_Top(0).Elevation + ElPointHoriz, TrafficSeparator.PointCodeEmpty)
            pTemplateTraffic_Barrier_Top(5) = pts.Add(pTemplateTraffic_Barrier_Top(4).Offset, pTemplateTraffic_Barrier_Top(4).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACER)
            pTemplateTraffic_Barrier_Top(6) = pts.Add(pTemplateTraffic_Barrier_Top(5).Offset - Units.Inch9, pTemplateTraffic_Barrier_Top(5).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPR) 'point add
            pTemplateTraffic_Barrier_Top(7) = pts.Add(pTemplateTraffic_Barrier_Top(4).Offset, pTemplateTraffic_Barrier_Top(4).Elevation - FrictionCourseDepth, TrafficSeparator.PointCodeEmpty)

            '----------------- Intersect slope

            ' Intersect the slope of the Top portion with the slope of the datum line -- Like a street crown point
            Dim ISlope1 As Double
            Dim ISlope2 As Double
            Dim OSlope2 As Double
            ' Fixed inputs to the intersection call: both top points get 0.02, and the second
            ' slope value is 1 for point 2 and -1 for point 6.
            ISlope1 = 0.02
            ISlope2 = 1
            OSlope2 = -1
            Dim dWidthTotal As Double
            dWidthTotal = dSeparatorWidth + 1
            Dim bIntersectionOccurs As Boolean
            bIntersectionOccurs = False
            ' Asks GetIntersectionOf_Point1Slope1_Point2Slope2 for a point from points 2 and 6
            ' with the slopes above, plus dWidthTotal (the width plus 1); the result is used only
            ' when bIntersectionOccurs is True after the call.
            Dim InterceptPoint As Point2d = GetIntersectionOf_Point1Slope1_Point2Slope2(pTemplateTraffic_Barrier_Top(2).Offset, pTemplateTraffic_Barrier_Top(2).Elevation, ISlope1, ISlope2, pTemplateTraffic_Barrier_Top(6).Offset, pTemplateTraffic_Barrier_Top(6).Elevation, ISlope1, OSlope2, dWidthTotal, bIntersectionOccurs)
            ' The branches differ in the crown and link count: with an intersection the top has
            ' nine links through point 8; without one it has eight and runs straight from point 2
            ' to point 6.
            If bIntersectionOccurs Then

                ' The crown point takes the returned X as its offset and Y as its elevation.
                pTemplateTraffic_Barrier_Top(8) = pts.Add(InterceptPoint.X, InterceptPoint.Y, TrafficSeparator.PointCodeTOPC) 'top center point

                ' From here the links, shape, pavement and base repeat the Layout branch exactly,
                ' with the same indices.
                lTemplateTraffic_Barrier_Top(0) = lks.Add(pTemplateTraffic_Barrier_Top(0), pTemplateTraffic_Barrier_Top(1), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(1) = lks.Add(pTemplateTraffic_Barrier_Top(1), pTemplateTraffic_Barrier_Top(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(2) = lks.Add(pTemplateTraffic_Barrier_Top(2), pTemplateTraffic_Barrier_Top(8), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(3) = lks.Add(pTemplateTraffic_Barrier_Top(8), pTemplateTraffic_Barrier_Top(6), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(4) = lks.Add(pTemplateTraffic_Barrier_Top(6), pTemplateTraffic_Barrier_Top(5), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(5) = lks.Add(pTemplateTraffic_Barrier_Top(5), pTemplateTraffic_Barrier_Top(4), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(6) = lks.Add(pTemplateTraffic_Barrier_Top(4), pTemplateTraffic_Barrier_Top(7), TrafficSeparator.LinkCodeEmpty)
                ' The friction course bottom is the datum only when nothing is drawn below it.
                If PavementDepth <= 0 Then
                    lTemplateTraffic_Barrier_Top(7) = lks.Add(pTemplateTraffic_Barrier_Top(7), pTemplateTraffic_Barrier_Top(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Else
                    lTemplateTraffic_Barrier_Top(7) = lks.Add(pTemplateTraffic_Barrier_Top(7), pTemplateTraffic_Barrier_Top(3), TrafficSeparator.LinkCodeEmpty)
                End If
                lTemplateTraffic_Barrier_Top(8) = lks.Add(pTemplateTraffic_Barrier_Top(3), pTemplateTraffic_Barrier_Top(0), TrafficSeparator.LinkCodeEmpty)

                ' One shape from all nine links, tagged as in Layout mode.
                shps.Add(lTemplateTraffic_Barrier_Top, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(ShapeCodeTrafficSeparator, ",")) 'shape for the top portion of traffic separator

                If PavementDepth > 0 Then
                    pTrafficSeparatorPavement(0) = pTemplateTraffic_Barrier_Top(3)
                    pTrafficSeparatorPavement(1) = pTemplateTraffic_Barrier_Top(7)
                    pTrafficSeparatorPavement(2) = pts.Add(pTrafficSeparatorPavement(0).Offset, pTrafficSeparatorPavement(0).Elevation - PavementDepth, TrafficSeparator.PointCodeEmpty)
                    pTrafficSeparatorPavement(3) = pts.Add(pTrafficSeparatorPavement(1).Offset, pTrafficSeparatorPavement(1).Elevation - PavementDepth, TrafficSeparator.PointCodeEmpty)

                    ' Index 7 is the link from point 7 to point 3 in this nine-link layout.
                    lTrafficSeparatorPavement(0) = lTemplateTraffic_Barrier_Top(7) 'cl
                    lTrafficSeparatorPavement(1) = lks.Add(pTrafficSeparatorPavement(0), pTrafficSeparatorPavement(2), TrafficSeparator.LinkCodeEmpty)
                    If BaseDepth <= 0 Then
                        lTrafficSeparatorPavement(2) = lks.Add(pTrafficSeparatorPavement(2), pTrafficSeparatorPavement(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                    Else
                        lTrafficSeparatorPavement(2) = lks.Add(pTrafficSeparatorPavement(2), pTrafficSeparatorPavement(3), TrafficSeparator.LinkCodeEmpty)
                    End If
                    lTrafficSeparatorPavement(3) = lks.Add(pTrafficSeparatorPavement(3), pTrafficSeparatorPavement(1), TrafficSeparator.LinkCodeEmpty)

                    shps.Add(lTrafficSeparatorPavement, TrafficSeparatorPavementShapeCode)

                    ' Same nesting as above: no base without pavement.
                    If BaseDepth > 0 Then
                        pTrafficSeparatorBase(0) = pTrafficSeparatorPavement(2)
                        pTrafficSeparatorBase(1) = pTrafficSeparatorPavement(3)
                        pTrafficSeparatorBase(2) = pts.Add(pTrafficSeparatorBase(0).Offset, pTrafficSeparatorBase(0).Elevation - BaseDepth, TrafficSeparator.PointCodeEmpty)
                        pTrafficSeparatorBase(3) = pts.Add(pTrafficSeparatorBase(1).Offset, pTrafficSeparatorBase(1).Elevation - BaseDepth, TrafficSeparator.PointCodeEmpty)

                        lTrafficSeparatorBase(0) = lTrafficSeparatorPavement(2)
                        lTrafficSeparatorBase(1) = lks.Add(pTrafficSeparatorBase(1), pTrafficSeparatorBase(3), TrafficSeparator.LinkCodeEmpty)
                        lTrafficSeparatorBase(2) = lks.Add(pTrafficSeparatorBase(3), pTrafficSeparatorBase(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                        lTrafficSeparatorBase(3) = lks.Add(pTrafficSeparatorBase(2), pTrafficSeparatorBase(0), TrafficSeparator.LinkCodeEmpty)

                        shps.Add(lTrafficSeparatorBase, TrafficSeparatorBaseShapeCode)
                    End If
                End If

            Else
                Dim dOffsetCenterPoint As Double
                Dim dElevationCenterPoint As Double

                ' Midpoint of points 2 and 6 by half differences: point 2 at (1, 2) and point 6 at
                ' (5, 2.4) give 2 and 0.2, so point 8 lands at (3, 2.2).
                dOffsetCenterPoint = (pTemplateTraffic_Barrier_Top(6).Offset - pTemplateTraffic_Barrier_Top(2).Offset) / 2
                dElevationCenterPoint = (pTemplateTraffic_Barrier_Top(6).Elevation - pTemplateTraffic_Barrier_Top(2).Elevation) / 2

                ' Point 8 still carries the top-center code but is not linked; the top link below
                ' runs straight from point 2 to point 6 and passes through it.
                pTemplateTraffic_Barrier_Top(8) = pts.Add(pTemplateTraffic_Barrier_Top(2).Offset + dOffsetCenterPoint, pTemplateTraffic_Barrier_Top(2).Elevation + dElevationCenterPoint, TrafficSeparator.PointCodeTOPC) 'top center point

                lTemplateTraffic_Barrier_Top(0) = lks.Add(pTemplateTraffic_Barrier_Top(0), pTemplateTraffic_Barrier_Top(1), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(1) = lks.Add(pTemplateTraffic_Barrier_Top(1), pTemplateTraffic_Barrier_Top(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                ' Leaving out point 8 shifts every later link down one index compared with the
                ' other branches.
                lTemplateTraffic_Barrier_Top(2) = lks.Add(pTemplateTraffic_Barrier_Top(2), pTemplateTraffic_Barrier_Top(6), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(3) = lks.Add(pTemplateTraffic_Barrier_Top(6), pTemplateTraffic_Barrier_Top(5), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(4) = lks.Add(pTemplateTraffic_Barrier_Top(5), pTemplateTraffic_Barrier_Top(4), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
                lTemplateTraffic_Barrier_Top(5) = lks.Add(pTemplateTraffic_Barrier_Top(4), pTemplateTraffic_Barrier_Top(7), TrafficSeparator.LinkCodeEmpty)
                ' The datum rule is unchanged; only its slot has moved to 6.
                If PavementDepth <= 0 Then
                    lTemplateTraffic_Barrier_Top(6) = lks.Add(pTemplateTraffic_Barrier_Top(7), pTemplateTraffic_Barrier_Top(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Else
                    lTemplateTraffic_Barrier_Top(6) = lks.Add(pTemplateTraffic_Barrier_Top(7), pTemplateTraffic_Barrier_Top(3), TrafficSeparator.LinkCodeEmpty)
                End If
                ' The closing link lands in slot 7, leaving slot 8 empty.
                lTemplateTraffic_Barrier_Top(7) = lks.Add(pTemplateTraffic_Barrier_Top(3), pTemplateTraffic_Barrier_Top(0), TrafficSeparator.LinkCodeEmpty)
                ' Trims the array to eight entries so the empty ninth slot is not handed to
                ' shps.Add along with the real links.
                ReDim Preserve lTemplateTraffic_Barrier_Top(7)

                shps.Add(lTemplateTraffic_Barrier_Top, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(ShapeCodeTrafficSeparator, ",")) 'shape for the top portion of traffic separator

                If PavementDepth > 0 Then
                    pTrafficSeparatorPavement(0) = pTemplateTraffic_Barrier_Top(3)
                    ' Only the link indices shifted in this branch; point 7 is still the lower
                    ' right corner of the friction course.
                    pTrafficSeparatorPavement(1) = pTemplateTraffic_Barrier_Top(7)
                    pTrafficSeparatorPavement(2) = pts.Add(pTrafficSeparatorPavement(0).Offset, pTrafficSeparatorPavement(0).Elevation - PavementDepth, TrafficSeparator.PointCodeEmpty)
                    pTrafficSeparatorPavement(3) = pts.Add(pTrafficSeparatorPavement(1).Offset, pTrafficSeparatorPavement(1).Elevation - PavementDepth, TrafficSeparator.PointCodeEmpty)

                    ' Shares the link from point 7 to point 3, which is index 6 in this branch
                    ' because point 8 was left out of the loop.
                    lTrafficSeparatorPavement(0) = lTemplateTraffic_Barrier_Top(6) 'cl
                    lTrafficSeparatorPavement(1) = lks.Add(pTrafficSeparatorPavement(0), pTrafficSeparatorPavement(2), TrafficSeparator.LinkCodeEmpty)
                    If BaseDepth <= 0 Then
                        lTrafficSeparatorPavement(2) = lks.Add(pTrafficSeparatorPavement(2), pTrafficSeparatorPavement(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                    Else
                        lTrafficSeparatorPavement(2) = lks.Add(pTrafficSeparatorPavement(2), pTrafficSeparatorPavement(3), TrafficSeparator.LinkCodeEmpty)
                    End If
                    lTrafficSeparatorPavement(3) = lks.Add(pTrafficSeparatorPavement(3), pTrafficSeparatorPavement(1), TrafficSeparator.LinkCodeEmpty)

                    shps.Add(lTrafficSeparatorPavement, TrafficSeparatorPavementShapeCode)

                    ' The base is nested under the pavement as in the other branches, with the
                    ' datum always on its bottom.
                    If BaseDepth > 0 Then
                        pTrafficSeparatorBase(0) = pTrafficSeparatorPavement(2)
                        pTrafficSeparatorBase(1) = pTrafficSeparatorPavement(3)
                        pTrafficSeparatorBase(2) = pts.Add(pTrafficSeparatorBase(0).Offset, pTrafficSeparatorBase(0).Elevation - BaseDepth, TrafficSeparator.PointCodeEmpty)
                        pTrafficSeparatorBase(3) = pts.Add(pTrafficSeparatorBase(1).Offset, pTrafficSeparatorBase(1).Elevation - BaseDepth, TrafficSeparator.PointCodeEmpty)

                        lTrafficSeparatorBase(0) = lTrafficSeparatorPavement(2)
                        lTrafficSeparatorBase(1) = lks.Add(pTrafficSeparatorBase(1), pTrafficSeparatorBase(3), TrafficSeparator.LinkCodeEmpty)
                        lTrafficSeparatorBase(2) = lks.Add(pTrafficSeparatorBase(3), pTrafficSeparatorBase(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                        lTrafficSeparatorBase(3) = lks.Add(pTrafficSeparatorBase(2), pTrafficSeparatorBase(0), TrafficSeparator.LinkCodeEmpty)

                        shps.Add(lTrafficSeparatorBase, TrafficSeparatorBaseShapeCode)
                    End If
                End If
            End If
        End If

    End Sub

End Class
