' Builds a Civil 3D corridor cross-section piece: a two-segment top surface with a crown point
' between its ends, and up to four pavement layers stacked beneath it. The corridor calls
' GetInputParametersImplement to register defaults for side, slopes, layer depths and codes.
' DrawImplement then reads them back and falls back to the class constants when a lookup throws.
' In layout mode the top spans a fixed 6 units. Otherwise the width and end elevation come from a
' named marked point measured against the alignment origin, and the slopes may be replaced by the
' alignment's cross slopes. Each layer is a closed six-link shape whose top points are the bottom
' points of the layer above.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports PELTELINSubAssemblyUtilities

''' <summary>
''' The fields hold the built-in default codes. DrawImplement declares locals with the same names
''' and reaches these fields through Me., so inside that method an unqualified name means the local.
''' </summary>
Public Class TelneTro
    Inherits SATemplate
    ''' <summary>
    ''' A Side value of 0 draws toward positive offsets (Direction 1), and any other stored value
    ''' mirrors the geometry. This value is also the fallback when the Side parameter cannot be
    ''' read.
    ''' </summary>
    Private Const DefaultSide As Integer = 0
    ''' <summary>
    ''' Default stored in the marked point parameter; DrawImplement looks up a marked point by
    ''' whatever name that parameter holds.
    ''' </summary>
    Private Const MarkedPointName As String = "Empty"

    ''' <summary>
    ''' Default top slopes, given as rise per unit of offset. Slope1 is used from the origin outward
    ''' and Slope2 from the outer edge back toward the crown.
    ''' </summary>
    Private Const Slope1 As Double = 0.02
    Private Const Slope2 As Double = 0.02
    ''' <summary>
    ''' Outside layout mode, a value greater than zero is passed to the alignment's
    ''' GetCrossSlopeAtStation and replaces the matching plain slope; zero or less keeps the plain
    ''' slope.
    ''' </summary>
    Private Const Slope1SuperElevation As Integer = 7
    Private Const Slope2SuperElevation As Integer = 3
    ''' <summary>
    ''' Default layer thicknesses registered as parameters; a layer below the first is drawn only
    ''' when its depth is greater than zero.
    ''' </summary>
    Private Const Pave1Depth As Double = 0.33
    Private Const Pave2Depth As Double = 0.33
    Private Const Pave3Depth As Double = 0.33
    Private Const Pave4Depth As Double = 1.0


    ''' <summary>
    ''' Codes come from the CodesSpecific table. DrawImplement puts any user-entered code in front,
    ''' separated by a comma, so the built-in code is kept whether or not the lookup succeeds.
    ''' </summary>
    Private PointCodeCrown As String = CodesSpecific.Codes.Crown.Code
    ''' <summary>
    ''' Empty codes are used for the points below the top and for the vertical side links of each
    ''' shape.
    ''' </summary>
    Private PointCodeEmpty As String = String.Empty

    Private LinkCodeTop As String = CodesSpecific.Codes.Top.Code
    Private LinkCodePave1 As String = CodesSpecific.Codes.Pave1.Code
    Private LinkCodePave2 As String = CodesSpecific.Codes.Pave2.Code
    Private LinkCodePave3 As String = CodesSpecific.Codes.Base.Code
    Private LinkCodePave4 As String = CodesSpecific.Codes.SubBase.Code
    Private LinkCodeDatum As String = CodesSpecific.Codes.Datum.Code
    Private LinkCodeEmpty As String = String.Empty

    Private ShapeCodePave1 As String = CodesSpecific.Codes.Pave1.Code
    Private ShapeCodePave2 As String = CodesSpecific.Codes.Pave2.Code
    Private ShapeCodePave3 As String = CodesSpecific.Codes.Base.Code
    Private ShapeCodePave4 As String = CodesSpecific.Codes.SubBase.Code

    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' No logical names are declared beyond what the base class adds.
        MyBase.GetLogicalNamesImplement(corridorState)
    End Sub

    ''' <summary>
    ''' Use this method to get any input params for your subassembly.
    ''' </summary>
    ''' <param name="corridorState">
    ''' <para>This argument is an object that provides current corridor 
    ''' <see href="CorridorState.html">state</see> to the subassembly.</para>
    ''' </param>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' The base call runs first, then this method adds its own entries. The keys added here are
        ' exactly the names DrawImplement reads, so a rename has to be made in both places.
        MyBase.GetInputParametersImplement(corridorState)

        Dim Params As ParamLongCollection
        Dim ParamsDouble As ParamDoubleCollection
        Dim ParamsString As ParamStringCollection

        Params = corridorState.ParamsLong
        ParamsDouble = corridorState.ParamsDouble
        ParamsString = corridorState.ParamsString

        ' Integers go into the long collection, slopes and depths into the double collection, and
        ' codes into the string collection; DrawImplement reads each key from the same collection
        ' it was added to.
        Params.Add("Side", DefaultSide)
        Params.Add("Slope1SuperElevation", Slope1SuperElevation)
        Params.Add("Slope2SuperElevation", Slope2SuperElevation)

        ParamsDouble.Add("Slope1", Slope1)
        ParamsDouble.Add("Slope2", Slope2)
        ParamsDouble.Add("Pave1Depth", Pave1Depth)
        ParamsDouble.Add("Pave2Depth", Pave2Depth)
        ParamsDouble.Add("Pave3Depth", Pave3Depth)
        ParamsDouble.Add("Pave4Depth", Pave4Depth)

        ParamsString.Add("MarkedPointName", MarkedPointName)
        ParamsString.Add("PointCodeCrown", PointCodeCrown)

        ParamsString.Add("LinkCodeTop", LinkCodeTop)
        ParamsString.Add("LinkCodePave1", LinkCodePave1)
        ParamsString.Add("LinkCodePave2", LinkCodePave2)
        ParamsString.Add("LinkCodePave3", LinkCodePave3)
        ParamsString.Add("LinkCodePave4", LinkCodePave4)
        ParamsString.Add("LinkCodeDatum", LinkCodeDatum)

    End Sub

    ''' <summary>
    ''' Use this method to get any output params for your subassembly.
    ''' </summary>
    ''' <param name="corridorState">
    ''' <para>This argument is an object that provides current corridor 
    ''' <see href="CorridorState.html">state</see> to the subassembly.</para>
    ''' </param>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' No output parameters are added beyond the base class's.
        MyBase.GetOutputParametersImplement(corridorState)
    End Sub

    ''' <summary>
    ''' Use this method to define how your subassembly draws.
    ''' </summary>
    ''' <param name="corridorState">
    ''' <para>This argument is an object that provides current corridor 
    ''' <see href="CorridorState.html">state</see> to the subassembly.</para>
    ''' </param>
    Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)

        'Get Subassembly Inputs
        Dim ParamsDouble As ParamDoubleCollection
        Dim ParamsLong As ParamLongCollection
        Dim ParamsString As ParamStringCollection
        Dim Points As PointCollection, Links As LinkCollection
        Dim Shapes As ShapeCollection

        ParamsDouble = corridorState.ParamsDouble
        ParamsLong = corridorState.ParamsLong
        ParamsString = corridorState.ParamsString
        Points = corridorState.Points
        Links = corridorState.Links
        Shapes = corridorState.Shapes

        'Local Variables 
        Dim OffsetTargetParam As ParamOffsetTargetCollection
        OffsetTargetParam = corridorState.ParamsOffsetTarget

        'Local Variables 
        Dim ElevationTargetParam As ParamElevationTargetCollection
        ElevationTargetParam = corridorState.ParamsElevationTarget

        Dim Side As Integer
        ' Every parameter read is wrapped in its own Try. A missing or unreadable value falls back
        ' to a constant instead of stopping the draw.
        Try
            Side = ParamsLong.Value("Side")
        Catch ex As Exception
            Side = DefaultSide
        End Try
        Dim Direction As Integer
        ' For example, Side 0 gives Direction 1, while Side 1 or 2 gives Direction -1; every
        ' offset below is multiplied by Direction.
        If (Side = DefaultSide) Then
            Direction = 1
        Else
            Direction = -1
        End If

        Dim SuperElevationSlope1 As Integer
        Try
            ' A value of 0 here later skips the superelevation lookup for Slope1.
            SuperElevationSlope1 = ParamsLong.Value("Slope1SuperElevation")
        Catch ex As Exception
            SuperElevationSlope1 = Slope1SuperElevation
        End Try

        Dim SuperElevationSlope2 As Integer
        Try
            SuperElevationSlope2 = ParamsLong.Value("Slope2SuperElevation")
        Catch ex As Exception
            SuperElevationSlope2 = Slope2SuperElevation
        End Try

        Dim BaseSlope1 As Double
        Try
            BaseSlope1 = ParamsDouble.Value("Slope1")
        Catch ex As Exception
            BaseSlope1 = Slope1
        End Try

        Dim BaseSlope2 As Double
        Try
            BaseSlope2 = ParamsDouble.Value("Slope2")
        Catch ex As Exception
            BaseSlope2 = Slope2
        End Try

        ' On a failed read each layer depth falls back to the literal 0.33.
        Dim Pave1Depth As Double
        Try
            Pave1Depth = ParamsDouble.Value("Pave1Depth")
        Catch ex As Exception
            Pave1Depth = 0.33
        End Try

        Dim Pave2Depth As Double
        Try
            Pave2Depth = ParamsDouble.Value("Pave2Depth")
        Catch ex As Exception
            Pave2Depth = 0.33
        End Try

        Dim Pave3Depth As Double
        Try
            Pave3Depth = ParamsDouble.Value("Pave3Depth")
        Catch ex As Exception
            Pave3Depth = 0.33
        End Try

        Dim Pave4Depth As Double
        Try
            Pave4Depth = ParamsDouble.Value("Pave4Depth")
        Catch ex As Exception
            Pave4Depth = 0.33
        End Try

        Dim MarkedPoint As String
        ' Unlike the other parameters, a failed read of the marked point name records a corridor
        ' error and leaves DrawImplement before any point is added, in layout mode too.
        Try
            MarkedPoint = ParamsString.Value("MarkedPointName")
        Catch ex As Exception
            MarkedPoint = MarkedPointName
            FDOTSAUtilities.RecordError(corridorState, CorridorError.CalculatedValueForceNegative, "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
            Exit Sub
        End Try

        Dim PointCodeCrown As String
        Try
            ' A user value of A becomes A, followed by a comma and the built-in crown code.
            ' FormatCodes later receives the combined string with a comma separator.
            PointCodeCrown = ParamsString.Value("PointCodeCrown") & "," & Me.PointCodeCrown
        Catch ex As Exception
            PointCodeCrown = Me.PointCodeCrown
        End Try

        Dim LinkCodeTop As String
        Try
            LinkCodeTop = ParamsString.Value("LinkCodeTop") & "," & Me.LinkCodeTop
        Catch ex As Exception
            LinkCodeTop = Me.LinkCodeTop
        End Try

        Dim LinkCodePave1 As String
        Try
            LinkCodePave1 = ParamsString.Value("LinkCodePave1") & "," & Me.LinkCodePave1
        Catch ex As Exception
            LinkCodePave1 = Me.LinkCodePave1
        End Try

        Dim LinkCodePave2 As String
        Try
            LinkCodePave2 = ParamsString.Value("LinkCodePave2") & "," & Me.LinkCodePave2
        Catch ex As Exception
            LinkCodePave2 = Me.LinkCodePave2
        End Try

        Dim LinkCodePave3 As String
        Try
            LinkCodePave3 = ParamsString.Value("LinkCodePave3") & "," & Me.LinkCodePave3
        Catch ex As Exception
            LinkCodePave3 = Me.LinkCodePave3
        End Try

        Dim LinkCodePave4 As String
        Try
            LinkCodePave4 = ParamsString.Value("LinkCodePave4") & "," & Me.LinkCodePave4
        Catch ex As Exception
            LinkCodePave4 = Me.LinkCodePave4
        End Try

        Dim LinkCodeDatum As String
        Try
            LinkCodeDatum = ParamsString.Value("LinkCodeDatum") & "," & Me.LinkCodeDatum
        Catch ex As Exception
            LinkCodeDatum = Me.LinkCodeDatum
        End Try

        Dim ShapeCodePave1 As String
        Try
            ShapeCodePave1 = ParamsString.Value("ShapeCodePave1") & "," & Me.ShapeCodePave1
        Catch ex As Exception
            ShapeCodePave1 = Me.ShapeCodePave1
        End Try

        Dim ShapeCodePave2 As String
        Try
            ShapeCodePave2 = ParamsString.Value("ShapeCodePave2") & "," & Me.ShapeCodePave2
        Catch ex As Exception
            ShapeCodePave2 = Me.ShapeCodePave2
        End Try

        Dim ShapeCodePave3 As String
        Try
            ShapeCodePave3 = ParamsString.Value("ShapeCodePave3") & "," & Me.ShapeCodePave3
        Catch ex As Exception
            ShapeCodePave3 = Me.ShapeCodePave3
        End Try

        Dim ShapeCodePave4 As String
        Try
            ShapeCodePave4 = ParamsString.Value("ShapeCodePave4") & "," & Me.ShapeCodePave4
        Catch ex As Exception
            ShapeCodePave4 = Me.ShapeCodePave4
        End Try

        ' The 15 points are three per level (inner edge, crown, outer edge) across five levels:
        ' the top and the bottom of each of the four layers. Each link array holds the six links
        ' of one closed shape.
        Dim Point(14) As Autodesk.Civil.DatabaseServices.Point
        Dim Link11(5) As Link
        Dim Link12(5) As Link
        Dim Link21(5) As Link
        Dim Link22(5) As Link
        Dim Pave1, Pave2, Pave3, Pave4 As Autodesk.Civil.DatabaseServices.Shape

        'Local Variables 
        Dim Depth As Double
        Dim Slope1Length As Double
        Dim Slope2Length As Double

        'START CUSTOM SUBASSEMBLY CODE
        Depth = 0
        ' Layout widths: the outer edge sits 6 units out and the crown halfway, at 3. Outside
        ' layout mode, Slope1Length is replaced from the marked point.
        Slope1Length = 6
        Slope2Length = 3

        ' Layout mode draws a fixed-width preview without the alignment. The lower layers are
        ' nested, so a zero depth also drops every layer beneath it, and no datum code is added.
        If corridorState.Mode = CorridorMode.Layout Then

            Depth = Pave1Depth

            Point(0) = Points.Add(0, 0, "")
            ' With Direction 1 and BaseSlope1 0.02, Point1 lands at (3, 0.06) and Point2 at (6,
            ' 0), so the second segment falls back to elevation 0. BaseSlope2 plays no part in
            ' layout mode.
            Point(1) = Points.Add(Point(0).Offset + Slope2Length * Direction, Point(0).Elevation + Slope2Length * BaseSlope1, FDOTSAUtilities.FormatCodes(PointCodeCrown, ","))
            Point(2) = Points.Add(Point(0).Offset + Slope1Length * Direction, 0, PointCodeEmpty)

            ' Points 3, 4 and 5 sit directly below Points 2, 1 and 0 by Depth. With a depth of
            ' 0.33, Point4 is at (3, -0.27).
            Point(3) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)
            Point(4) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
            Point(5) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)

            ' The links form one loop: across the top from inner to outer edge, down the outer
            ' side, back along the bottom, then up the inner side to close at Point0. Shapes.Add
            ' receives them in that order.
            Link11(0) = Links.Add(Point(0), Point(1), FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            Link11(1) = Links.Add(Point(1), Point(2), FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            Link11(2) = Links.Add(Point(2), Point(3), LinkCodeEmpty)
            Link11(3) = Links.Add(Point(3), Point(4), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
            Link11(4) = Links.Add(Point(4), Point(5), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
            Link11(5) = Links.Add(Point(5), Point(0), LinkCodeEmpty)
            Pave1 = Shapes.Add(Link11, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave1, ","))


            ' Pave3 and Pave4 are only reached when this test passes, so in layout mode a zero
            ' Pave2Depth stops all drawing below Pave1.
            If Pave2Depth > 0 Then
                Depth = Depth + Pave2Depth

                ' Depth accumulates from the top. With default depths, this level is 0.33 + 0.33 =
                ' 0.66 below the top points.
                Point(6) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)
                Point(7) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
                Point(8) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)

                ' Pave2 adds its own links over Pave1's bottom points in reverse order. Each shape
                ' therefore closes its own loop, while neighbouring layers share points.
                Link12(0) = Links.Add(Point(5), Point(4), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
                Link12(1) = Links.Add(Point(4), Point(3), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
                Link12(2) = Links.Add(Point(3), Point(8), LinkCodeEmpty)
                Link12(3) = Links.Add(Point(8), Point(7), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                Link12(4) = Links.Add(Point(7), Point(6), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                Link12(5) = Links.Add(Point(6), Point(5), LinkCodeEmpty)
                Pave2 = Shapes.Add(Link12, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave2, ","))

                If Pave3Depth > 0 Then
                    Depth = Depth + Pave3Depth

                    Point(9) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)
                    Point(10) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
                    Point(11) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)

                    Link21(0) = Links.Add(Point(6), Point(7), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                    Link21(1) = Links.Add(Point(7), Point(8), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                    Link21(2) = Links.Add(Point(8), Point(11), LinkCodeEmpty)
                    Link21(3) = Links.Add(Point(11), Point(10), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                    Link21(4) = Links.Add(Point(10), Point(9), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                    Link21(5) = Links.Add(Point(9), Point(6), LinkCodeEmpty)
                    Pave3 = Shapes.Add(Link21, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave3, ","))

                    If Pave4Depth > 0 Then
                        Depth = Depth + Pave4Depth

                        ' With default depths the deepest level is 0.33 * 3 + 1.0 = 1.99 below the
                        ' top.
                        Point(12) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)
                        Point(13) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
                        Point(14) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)

                        Link22(0) = Links.Add(Point(9), Point(10), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                        Link22(1) = Links.Add(Point(10), Point(11), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                        Link22(2) = Links.Add(Point(11), Point(14), LinkCodeEmpty)
                        Link22(3) = Links.Add(Point(14), Point(13), FDOTSAUtilities.FormatCodes(LinkCodePave4, ","))
                        Link22(4) = Links.Add(Point(13), Point(12), FDOTSAUtilities.FormatCodes(LinkCodePave4, ","))
                        Link22(5) = Links.Add(Point(12), Point(9), LinkCodeEmpty)
                        Pave4 = Shapes.Add(Link22, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave4, ","))

                    End If
                End If
            End If

        Else


            ' The alignment is opened by id through the transaction manager of the host's working
            ' database.
            Dim Database As Autodesk.AutoCAD.DatabaseServices.Database = HostApplicationServices.WorkingDatabase
            Dim AcadTransactionManager As Autodesk.AutoCAD.DatabaseServices.TransactionManager

            AcadTransactionManager = Database.TransactionManager

            Dim AlignmentID As ObjectId
            Dim AlignmentOrigin As New PointInMem

            Dim MarkedPoint0 As ParamPoint
            Dim MarkedPointStation As Double = 0, MarkedPointOffset As Double = 0
            Dim OffsetCurb As Double
            Dim ElevationDif As Double = 0
            Dim Slope As Double

            ' Everything from the alignment lookup to the marked point sits in one Try, and any
            ' failure is swallowed. Values then keep whatever was set before the failure:
            ' Slope1Length stays 6, ElevationDif stays 0, and a slope keeps its parameter value
            ' unless it was already replaced.
            Try
                FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, AlignmentID, AlignmentOrigin)

                Dim m_Alignment As Alignment = AcadTransactionManager.GetObject(AlignmentID, OpenMode.ForRead, False, True)

                If SuperElevationSlope1 > 0 Then
                    Try
                        ' The cross slope is read at the origin's station. If this call fails, the
                        ' inner Catch keeps the parameter slope and the marked point lookup still
                        ' runs.
                        BaseSlope1 = m_Alignment.GetCrossSlopeAtStation(AlignmentOrigin.Station, SuperElevationSlope1, True)
                    Catch ex As Exception
                    End Try
                End If

                If SuperElevationSlope2 > 0 Then
                    Try
                        BaseSlope2 = m_Alignment.GetCrossSlopeAtStation(AlignmentOrigin.Station, SuperElevationSlope2, True)
                    Catch ex As Exception
                    End Try
                End If

                ' The marked point is resolved by name through the corridor state.
                MarkedPoint0 = FDOTSAUtilities.GetMarkedPoint(MarkedPoint, corridorState)

                ' The marked point's offset from the alignment is made relative to the origin's
                ' offset. For example, an origin offset of 2 and a marked offset of 8 give
                ' OffsetCurb 6; with Direction 1, Slope1Length becomes 6.
                m_Alignment.StationOffset(MarkedPoint0.Station, MarkedPoint0.Offset, MarkedPointStation, MarkedPointOffset)
                OffsetCurb = MarkedPointOffset - AlignmentOrigin.Offset
                ' ElevationDif is measured from the origin, and it becomes Point2's elevation
                ' because Point0 is placed at 0.
                ElevationDif = MarkedPoint0.Elevation - AlignmentOrigin.Elevation
                ' The width out to the marked point becomes the outer link length, so the outer
                ' top edge lands at the marked point. OffsetCurb carries the side's sign, which
                ' Direction puts back when the points are placed.
                Slope1Length = OffsetCurb * Direction

                Slope = ElevationDif / OffsetCurb
            Catch ex As Exception
            End Try

            'Get Point
            Depth = Pave1Depth
            ' The crown starts halfway across whatever width the marked point produced.
            Slope2Length = Slope1Length / 2


            Point(0) = Points.Add(0, 0, "")
            ' Point1 starts halfway across, raised by half the end elevation difference. For
            ' Slope1Length 6, BaseSlope1 0.02 and ElevationDif 0.4, it starts at (3, 0.06 + 0.2 =
            ' 0.26).
            Point(1) = Points.Add(Point(0).Offset + Slope2Length * Direction, Point(0).Elevation + (Slope2Length * BaseSlope1 + ElevationDif / 2), FDOTSAUtilities.FormatCodes(PointCodeCrown, ","))
            ' Point2 takes ElevationDif directly, which matches the marked point only because
            ' Point0 sits at elevation 0.
            Point(2) = Points.Add(Point(0).Offset + Slope1Length * Direction, ElevationDif, PointCodeEmpty)


            ' One line leaves Point0 heading in Direction and the other leaves Point2 heading
            ' back, so the two top segments are aimed toward each other.
            Dim alpha1 As Double = Direction
            Dim alpha2 As Double = -Direction
            Dim intercept As Double = Slope1Length + 1
            Dim Intersectflag As Boolean = False

            ' Point0 with BaseSlope1 and Point2 with BaseSlope2 are handed to the helper; it
            ' returns a Point2d and sets Intersectflag.
            Dim IntersectionPoint As Point2d = FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(Point(0).Offset, Point(0).Elevation, BaseSlope1, alpha1, Point(2).Offset, Point(2).Elevation, BaseSlope2, alpha2, intercept, Intersectflag)

            ' Point1 is moved only when the flag is set and neither coordinate is zero. Otherwise
            ' it keeps the halfway placement above. And evaluates all three tests.
            If Intersectflag = True And IntersectionPoint.X <> 0 And IntersectionPoint.Y <> 0 Then
                Point(1).Offset = IntersectionPoint.X
                Point(1).Elevation = IntersectionPoint.Y
            End If

            ' The bottom points are added after Point1 may have moved, so Point4 sits under the
            ' final crown; adding them earlier would leave it under the halfway placement.
            Point(3) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)
            Point(4) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
            Point(5) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)

            ' This is the same six-link loop as in layout mode, now using the marked-point width.
            Link11(0) = Links.Add(Point(0), Point(1), FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            Link11(1) = Links.Add(Point(1), Point(2), FDOTSAUtilities.FormatCodes(LinkCodeTop, ","))
            Link11(2) = Links.Add(Point(2), Point(3), LinkCodeEmpty)
            Link11(3) = Links.Add(Point(3), Point(4), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
            Link11(4) = Links.Add(Point(4), Point(5), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
            Link11(5) = Links.Add(Point(5), Point(0), LinkCodeEmpty)
            Pave1 = Shapes.Add(Link11, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave1, ","))


            ' Outside layout each lower layer is tested on its own depth, while Depth still
            ' accumulates every positive depth above it. A skipped layer passes its top points on,
            ' so the next layer hangs from the bottom of the deepest layer drawn above it.
            If Pave2Depth > 0 Then
                ' For example, with Pave2Depth 0 and Pave3Depth 0.33, Pave3 is drawn with its
                ' bottom 0.66 below the top and hangs directly from Pave1's bottom.
                Depth = Depth + Pave2Depth

                Point(6) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)
                Point(7) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
                Point(8) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)

                Link12(0) = Links.Add(Point(5), Point(4), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
                Link12(1) = Links.Add(Point(4), Point(3), FDOTSAUtilities.FormatCodes(LinkCodePave1, ","))
                Link12(2) = Links.Add(Point(3), Point(8), LinkCodeEmpty)
                Link12(3) = Links.Add(Point(8), Point(7), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                Link12(4) = Links.Add(Point(7), Point(6), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                Link12(5) = Links.Add(Point(6), Point(5), LinkCodeEmpty)
                Pave2 = Shapes.Add(Link12, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave2, ","))
            Else
                ' The aliases let the Pave3 and Pave4 blocks refer to Points 6 to 11 without
                ' knowing which layers above were skipped.
                Point(6) = Point(5)
                Point(7) = Point(4)
                Point(8) = Point(3)
            End If

            If Pave3Depth > 0 Then
                Depth = Depth + Pave3Depth

                Point(9) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)
                Point(10) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
                Point(11) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)

                Link21(0) = Links.Add(Point(6), Point(7), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                Link21(1) = Links.Add(Point(7), Point(8), FDOTSAUtilities.FormatCodes(LinkCodePave2, ","))
                Link21(2) = Links.Add(Point(8), Point(11), LinkCodeEmpty)
                Link21(3) = Links.Add(Point(11), Point(10), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                Link21(4) = Links.Add(Point(10), Point(9), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                Link21(5) = Links.Add(Point(9), Point(6), LinkCodeEmpty)
                Pave3 = Shapes.Add(Link21, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave3, ","))
            Else
                Point(9) = Point(6)
                Point(10) = Point(7)
                Point(11) = Point(8)
            End If

            If Pave4Depth > 0 Then
                Depth = Depth + Pave4Depth

                Point(12) = Points.Add(Point(0).Offset, Point(0).Elevation - Depth, PointCodeEmpty)
                Point(13) = Points.Add(Point(1).Offset, Point(1).Elevation - Depth, PointCodeEmpty)
                Point(14) = Points.Add(Point(2).Offset, Point(2).Elevation - Depth, PointCodeEmpty)

                Link22(0) = Links.Add(Point(9), Point(10), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                Link22(1) = Links.Add(Point(10), Point(11), FDOTSAUtilities.FormatCodes(LinkCodePave3, ","))
                Link22(2) = Links.Add(Point(11), Point(14), LinkCodeEmpty)
                Link22(3) = Links.Add(Point(14), Point(13), FDOTSAUtilities.FormatCodes(LinkCodePave4, ","))
                Link22(4) = Links.Add(Point(13), Point(12), FDOTSAUtilities.FormatCodes(LinkCodePave4, ","))
                Link22(5) = Links.Add(Point(12), Point(9), LinkCodeEmpty)
                Pave4 = Shapes.Add(Link22, FDOTSAUtilities.FormatCodes(Me.ShapeCodePave4, ","))
            End If

            ' The datum code goes on the two bottom links of the deepest layer drawn, checked from
            ' Pave4 upward, and falls back to Pave1 when no lower depth is positive. Codes.Add
            ' appends it, so those links carry both their pave code and the datum code. For
            ' example, Pave4Depth 0 with Pave3Depth 0.33 marks Link21(3) and Link21(4).
            If Pave4Depth > 0 Then
                Link22(3).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Link22(4).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
            ElseIf Pave3Depth > 0 Then
                Link21(3).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Link21(4).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
            ElseIf Pave2Depth > 0 Then
                Link12(3).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Link12(4).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
            Else
                Link11(3).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
                Link11(4).Codes.Add(FDOTSAUtilities.FormatCodes(LinkCodeDatum, ","))
            End If

        End If
        'END CUSTOM SUBASSEMBLY CODE

    End Sub

End Class
