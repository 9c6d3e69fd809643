' Builds a Civil 3D corridor subassembly that draws a lined ditch in cross-section: an open
' channel PavementDitchHeight deep and DitchBottomWidth wide, wrapped in a lining
' PavementThickness thick, as eight points joined by eight links into one closed shape. The
' constructor fills the default code strings from the Codes tables. GetInputParametersImplement
' registers the parameters with those defaults, and DrawImplement reads the same names back from
' the CorridorState, falling back to the constants and fields whenever a lookup throws. Each side
' face is either vertical or sloped; sloped lining faces are found by offsetting AutoCAD polylines
' by the lining thickness and intersecting the results. Insertion picks which top corner sits at
' the origin, and Side mirrors every horizontal offset.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific

''' <summary>
''' Wall Drainage Ditch SubAssembly Class
''' </summary>
''' <remarks></remarks>
Public Class RaldaNix
    Inherits SATemplate

#Region "Constant Section"
    ''' <summary>
    ''' Side index: 0 keeps horizontal offsets positive, and any other value mirrors them through
    ''' side_multiplier in DrawImplement.
    ''' </summary>
    Const Side As Integer = 0
    ''' <summary>
    ''' VerticalCaps 0 ends a sloped lining face at the point square to the slope from its top
    ''' vertex; a nonzero value ends it directly below that vertex.
    ''' </summary>
    Const VerticalCaps As Integer = 0
    ''' <summary>
    ''' Wall slope index 0 selects a vertical wall-side face, 1 to 6 select preset slopes, and 7
    ''' takes the WallSlope value.
    ''' </summary>
    Const WallSlopeIndexDefault As Integer = 0
    ''' <summary>
    ''' Back slope index 1, which DrawImplement maps to a slope of 1.0.
    ''' </summary>
    Const BackSlopeIndexDefault As Integer = 1
    ''' <summary>
    ''' Used only when BackSlopeIndex is 7. Slopes are rise over run, so a face's horizontal run is
    ''' its height divided by this value.
    ''' </summary>
    Const BackSlopeDefault As Double = 0.6667
    ''' <summary>
    ''' Used only when WallSlopeIndex is 7, with the same rise-over-run meaning as BackSlopeDefault.
    ''' </summary>
    Const WallSlopeDefault As Double = 0.66667
    ''' <summary>
    ''' Channel dimensions in drawing units: bottom width, channel depth below the origin, and
    ''' lining thickness.
    ''' </summary>
    Const DitchBottomWidthDefault As Double = 1.5
    Const PavementDitchHeightDefault As Double = 0.5
    Const PavementThicknessDefault As Double = 0.33
    ''' <summary>
    ''' Insertion 0 puts the wall-side top corner (DitchIn) at the origin; any other value puts the
    ''' back-side top corner (DitchOut) there.
    ''' </summary>
    Const InsertionDefault As Long = 0

    ''' <summary>
    ''' Default code strings filled by the constructor. Several hold comma-separated lists that go
    ''' through FDOTSAUtilities.FormatCodes with "," before use.
    ''' </summary>
    Dim PointCodeDefault, linkCodeDefault, LinkCodeTopDefault, LinkCodeSlopeDefault As String
    Dim LinkCodeBottomDefault, DitchInPointCodeDefault, DitchOutPointCodeDefault As String
    Dim FlowLineInPointCodeDefault, FlowLineOutPointCodeDefault, ShapeCodeDefault As String


#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' Every point added in DrawImplement carries this code, alongside any role-specific code.
        PointCodeDefault = Codes.Ditch.Code
        linkCodeDefault = Codes.Ditch.Code
        ' Top-surface code list. DrawImplement appends it after any user-supplied top codes, so
        ' these three codes are present in both cases.
        LinkCodeTopDefault = Codes.Top.Code + "," + Codes.DitchTop.Code + "," + Codes.Ditch.Code
        LinkCodeSlopeDefault = Codes.DitchTop.Code
        ' Bottom code list. Unlike the top and slope lists, a user value for LinkCodeBottom
        ' replaces this default instead of being prepended to it.
        LinkCodeBottomDefault = Codes.DitchBottom.Code + "," + Codes.Datum.Code
        DitchInPointCodeDefault = Codes.DitchIn.Code
        DitchOutPointCodeDefault = Codes.DitchOut.Code
        ' Both flowline points default to the same FlowlineDitch code.
        FlowLineInPointCodeDefault = Codes.FlowlineDitch.Code
        FlowLineOutPointCodeDefault = Codes.FlowlineDitch.Code
        ShapeCodeDefault = Codes.Ditch.Code
    End Sub

    ''' <summary>
    ''' This method collects all the inupt parameters
    ''' </summary>
    ''' <param name="corridorState">Corridor State Object.</param>
    Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)

        ' These names must match the keys DrawImplement reads, including the different
        ' capitalisation of FlowlineInPointCode and FlowLineOutPointCode. A key that fails to
        ' resolve there sends DrawImplement to its Catch default.
        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsString As ParamStringCollection = corridorState.ParamsString

        ' Integer choices go in the Long collection: side, cap style, insertion corner and the two
        ' slope indices.
        paramsLong.Add("Side", Side)
        paramsLong.Add("VerticalCaps", VerticalCaps)
        paramsLong.Add("Insertion", InsertionDefault)
        paramsLong.Add("BackSlopeIndex", BackSlopeIndexDefault)
        paramsLong.Add("WallSlopeIndex", WallSlopeIndexDefault)

        ' Dimensions and the custom slope values, which are read only when an index is 7.
        paramsDouble.Add("DitchBottomWidth", DitchBottomWidthDefault)
        paramsDouble.Add("PavementDitchHeight", PavementDitchHeightDefault)
        paramsDouble.Add("PavementThickness", PavementThicknessDefault)
        paramsDouble.Add("BackSlope", BackSlopeDefault)
        paramsDouble.Add("WallSlope", WallSlopeDefault)

        ' Link and point code lists. The shape code is not a parameter, because DrawImplement uses
        ' Codes.Ditch.Code directly.
        paramsString.Add("LinkCodeTop", LinkCodeTopDefault)
        paramsString.Add("LinkCodeSlope", LinkCodeSlopeDefault)
        paramsString.Add("LinkCodeBottom", LinkCodeBottomDefault)
        paramsString.Add("DitchInPointCode", DitchInPointCodeDefault)
        paramsString.Add("FlowlineInPointCode", FlowLineInPointCodeDefault)
        paramsString.Add("FlowLineOutPointCode", FlowLineOutPointCodeDefault)
        paramsString.Add("DitchOutPointCode", DitchOutPointCodeDefault)
    End Sub

    ''' <summary>
    ''' This method collects all the output parameters
    ''' </summary>
    ''' <param name="corridorState">Corridor State Object.</param>
    Protected Overrides Sub GetOutputParametersImplement(corridorState As CorridorState)
        ' Adds no output parameters beyond those of the base implementation.
        MyBase.GetOutputParametersImplement(corridorState)
    End Sub

    ''' <summary>
    ''' This method actually constructs the SubAssembly.
    ''' </summary>
    ''' <param name="corridorState">Corridor State Object.</param>
    Protected Overrides Sub DrawImplement(corridorState As CorridorState)

        ' Each input is read in its own Try/Catch, so a missing or unreadable value falls back to
        ' its default. The method then lays out eight points, links them in a ring and closes them
        ' into one shape.
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsString As ParamStringCollection = corridorState.ParamsString
        Dim points As PointCollection = corridorState.Points
        Dim links As LinkCollection = corridorState.Links
        Dim shapes As ShapeCollection = corridorState.Shapes

        Dim sideIndex As Integer
        Dim side_multiplier As Integer
        Dim dInsertion As Integer
        Dim DitchIn_VSlope_Pt As Integer
        Dim SlopeOfBack As Integer
        Dim SlopeOfWall As Integer
        Dim insSlope As Double
        Dim hoSlope As Double
        Dim wallSlopeValue As Double
        Dim backSlopeValue As Double
        Dim DitchBottomWidth As Double
        Dim PavementDitchHeight As Double
        Dim PavementThickness As Double
        Dim pointCodeBottom As String
        Dim pointCodeTop As String
        Dim pointCodeSlope As String
        Dim pointCodeDitchInDefault As String
        Dim pointCodeDitchOutDefault As String
        Dim pointCodeFlowlineInDefault As String
        Dim pointCodeFlowlineOutDefault As String
        ' pointDitch and linkDitch hold indices 0 to 7, one slot per vertex and per link (P0 to P7
        ' below). Link i joins Pi to Pi+1, and link 7 closes the ring back to P0.
        Dim pointDitch(7) As Point
        Dim linkDitch(7) As Link
        Dim shapeDrain As Autodesk.Civil.DatabaseServices.Shape

        Try
            sideIndex = paramsLong.Value("Side")
        Catch ex As Exception
            sideIndex = Side
        End Try

        ' Side 0 gives a multiplier of 1 and any other value gives -1, which flips every
        ' horizontal offset and offset-curve distance below so the section is drawn mirrored.
        Select Case sideIndex
            Case 0
                side_multiplier = 1
            Case Else
                side_multiplier = -1
        End Select
        Try
            dInsertion = paramsLong.Value("Insertion")
        Catch ex As Exception
            dInsertion = InsertionDefault
        End Try

        ' A nonzero value drops the cap point straight down from the top vertex instead of using
        ' the square offset point.
        Try
            DitchIn_VSlope_Pt = paramsLong.Value("VerticalCaps")
        Catch ex As Exception
            DitchIn_VSlope_Pt = VerticalCaps
        End Try

        Try
            SlopeOfBack = paramsLong.Value("BackSlopeIndex")
        Catch ex As Exception
            SlopeOfBack = BackSlopeIndexDefault
        End Try

        Try
            SlopeOfWall = paramsLong.Value("WallSlopeIndex")
        Catch ex As Exception
            SlopeOfWall = WallSlopeIndexDefault
        End Try


        ' Maps the wall index to a rise/run ratio that is used as a divisor; for example, index 2
        ' gives 0.5, so a depth of 0.5 needs a run of 1.0. Index 0 keeps 1.0 but never reaches a
        ' division, because it draws a vertical face. Index 7 is overridden below, and unlisted
        ' values keep 1.0.
        insSlope = 1.0
        Select Case SlopeOfWall
            Case 1
                insSlope = 1.0

            Case 2
                insSlope = 0.5

            Case 3
                insSlope = 1.0 / 3.0

            Case 4
                insSlope = 0.25

            Case 5
                insSlope = 0.2

            Case 6
                insSlope = 1.0 / 6.0

        End Select

        ' The back slope starts at 1/3, which index 3 and unlisted values also get. With Insertion
        ' 0, index 0 draws a vertical back face and ignores this value. With any other insertion
        ' the back face is always sloped, so index 0 gives a run of 1.5 for a depth of 0.5 there.
        hoSlope = 1.0 / 3.0
        Select Case SlopeOfBack
            Case 1
                hoSlope = 1.0

            Case 2
                hoSlope = 0.5

            Case 4
                hoSlope = 0.25

            Case 5
                hoSlope = 0.2

            Case 6
                hoSlope = 1.0 / 6.0

        End Select


        Try
            wallSlopeValue = paramsDouble.Value("WallSlope")
        Catch ex As Exception
            wallSlopeValue = WallSlopeDefault
        End Try

        ' Index 7 swaps the preset for the user's WallSlope; the default 0.66667 gives a run of
        ' about 1.5 per unit of depth.
        If SlopeOfWall = 7 Then
            insSlope = wallSlopeValue
        End If

        Try
            backSlopeValue = paramsDouble.Value("BackSlope")
        Catch ex As Exception
            backSlopeValue = BackSlopeDefault
        End Try

        ' Index 7 likewise swaps in the user's BackSlope value.
        If SlopeOfBack = 7 Then
            hoSlope = backSlopeValue
        End If

        Try
            DitchBottomWidth = paramsDouble.Value("DitchBottomWidth")
        Catch ex As Exception
            DitchBottomWidth = DitchBottomWidthDefault
        End Try

        Try
            PavementDitchHeight = paramsDouble.Value("PavementDitchHeight")
        Catch ex As Exception
            PavementDitchHeight = PavementDitchHeightDefault
        End Try

        Try
            PavementThickness = paramsDouble.Value("PavementThickness")
        Catch ex As Exception
            PavementThickness = PavementThicknessDefault
        End Try

        Try
            ' The user's bottom list replaces the default outright.
            pointCodeBottom = paramsString.Value("LinkCodeBottom")
        Catch ex As Exception
            pointCodeBottom = LinkCodeBottomDefault
        End Try

        Try
            ' User top codes come first, followed by the defaults.
            pointCodeTop = paramsString.Value("LinkCodeTop") + "," + LinkCodeTopDefault
        Catch ex As Exception
            pointCodeTop = LinkCodeTopDefault
        End Try

        Try
            ' Slope links carry the full top list plus the user and default slope codes, so this
            ' must run after pointCodeTop is set. If the user value cannot be read, only the
            ' default slope code is appended.
            pointCodeSlope = pointCodeTop + "," + paramsString.Value("LinkCodeSlope") + "," + LinkCodeSlopeDefault
        Catch ex As Exception
            pointCodeSlope = pointCodeTop + "," + LinkCodeSlopeDefault
        End Try

        Try
            pointCodeDitchInDefault = paramsString.Value("DitchInPointCode")
        Catch ex As Exception
            pointCodeDitchInDefault = DitchInPointCodeDefault
        End Try

        Try
            pointCodeDitchOutDefault = paramsString.Value("DitchOutPointCode")
        Catch ex As Exception
            pointCodeDitchOutDefault = DitchOutPointCodeDefault
        End Try


        Try
            pointCodeFlowlineInDefault = paramsString.Value("FlowlineInPointCode")
        Catch ex As Exception
            pointCodeFlowlineInDefault = FlowLineInPointCodeDefault
        End Try

        Try
            pointCodeFlowlineOutDefault = paramsString.Value("FlowLineOutPointCode")
        Catch ex As Exception
            pointCodeFlowlineOutDefault = FlowLineOutPointCodeDefault
        End Try

        ' Insertion 0: P0 is the wall-side top corner (DitchIn). The ring runs across the lining
        ' top to P1, down the inner wall to the flowline P2, across the bottom to P3, up the back
        ' face to P4, then around the outside of the lining through P5, P6 and P7.
        If dInsertion = 0 Then

            pointDitch(0) = points.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(pointCodeDitchInDefault + "," + PointCodeDefault, ","))

            ' Vertical wall: the lining top is T wide and the outer face drops straight from P0 to
            ' P7 at depth H + T. With the defaults, P1 is 0.33 across and P7 is 0.83 down.
            If SlopeOfWall = 0 Then

                'Add Vertex 1
                pointDitch(1) = points.Add(pointDitch(0).Offset + (PavementThickness * side_multiplier), pointDitch(0).Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))
                'Add Vertex 2
                pointDitch(2) = points.Add(pointDitch(1).Offset, pointDitch(1).Elevation - PavementDitchHeight, FDOTSAUtilities.FormatCodes(pointCodeFlowlineInDefault + "," + PointCodeDefault, ","))

                '*****Add Vertex 7
                pointDitch(7) = points.Add(pointDitch(0).Offset, pointDitch(0).Elevation - PavementDitchHeight - PavementThickness, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

            Else

                '*****Add Vertex 7
                pointDitch(7) = points.Add(pointDitch(0).Offset + ((PavementDitchHeight + PavementThickness) / insSlope * side_multiplier),
                                           pointDitch(0).Elevation - PavementDitchHeight - PavementThickness, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                'Defining the Polyline of DitchAB 
                Dim DitchAB As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(0))
                ' Sloped wall: P7 lies on the outer face at depth H + T with a run of (H +
                ' T)/insSlope, which is 1.66 across and 0.83 down with default dimensions and
                ' index 2. The outer face P0 to P7 is then offset by the lining thickness to give
                ' the inner face.
                Dim DitchBC As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(7))

                Dim p1 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                p1.AddVertexAt(0, DitchAB, 0, 0, 0)
                p1.AddVertexAt(1, DitchBC, 0, 0, 0)


                'Offset the Polyline DitchAB By Width And offset Curves
                Dim off_cur As DBObjectCollection = p1.GetOffsetCurves(-PavementThickness * side_multiplier)

                'Offseted Polyline DitchAB
                Dim PlyOffsetedLine As Polyline = off_cur(0)


                'Defining the Polyline of DitchAH 
                Dim DitchAH As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(0))
                ' The level line through P0 only sets a direction. ExtendBoth below extends it
                ' without limit, so its length of 100 does not bound where P1 can land.
                Dim DitchHJ As New Point2d(DitchAH.X + 100, DitchAH.Y)

                Dim Poly3 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                Poly3.AddVertexAt(0, DitchAB, 0, 0, 0)
                Poly3.AddVertexAt(1, DitchHJ, 0, 0, 0)

                Dim pline1 As PointInMem

                Dim oCol1 As Point3dCollection = New Point3dCollection()


                ' P1 is where the inner face meets P0's level, at T divided by the sine of the
                ' face angle from P0. With T 0.33 and slope 0.5, the sine is about 0.447, giving
                ' about 0.74. P2 then goes down the same slope by depth H with a run of H/insSlope
                ' (1.0 here). The first intersection returned is taken.
                Poly3.IntersectWith(PlyOffsetedLine, Intersect.ExtendBoth, oCol1, IntPtr.Zero, IntPtr.Zero)

                Dim pline2 As New Point2d(oCol1(0).X, oCol1(0).Y)
                pline1 = ConvertAutoCADPoint2dToCivil3dPoint(pline2)

                '*****Add Vertex 1
                pointDitch(1) = points.Add(pline1.Offset, pline1.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                '*****Add Vertex 2
                pointDitch(2) = points.Add(pointDitch(1).Offset + ((PavementDitchHeight / insSlope) * side_multiplier), pointDitch(1).Elevation - PavementDitchHeight, FDOTSAUtilities.FormatCodes(pointCodeFlowlineInDefault + "," + PointCodeDefault, ","))

            End If

            '*****Add Vertex 3
            pointDitch(3) = points.Add(pointDitch(2).Offset + (DitchBottomWidth * side_multiplier), pointDitch(2).Elevation, FDOTSAUtilities.FormatCodes(pointCodeFlowlineOutDefault + "," + PointCodeDefault, ","))


            ' Back side, index 0, vertical face: P4 rises from P3 to P0's level, P5 steps across
            ' by the lining thickness and carries DitchOut, and P6 drops to depth H + T.
            If SlopeOfBack = 0 Then

                '*****Add Vertex 4
                pointDitch(4) = points.Add(pointDitch(3).Offset, pointDitch(0).Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                '*****Add Vertex 5
                pointDitch(5) = points.Add(pointDitch(4).Offset + (PavementThickness * side_multiplier), pointDitch(4).Elevation, FDOTSAUtilities.FormatCodes(pointCodeDitchOutDefault + "," + PointCodeDefault, ","))

                '*****Add Vertex 6
                pointDitch(6) = points.Add(pointDitch(5).Offset, pointDitch(5).Elevation - PavementDitchHeight - PavementThickness, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))
            Else
                '*****Add Vertex 4
                pointDitch(4) = points.Add(pointDitch(3).Offset + ((PavementDitchHeight / hoSlope) * side_multiplier), pointDitch(0).Elevation, FDOTSAUtilities.FormatCodes(pointCodeDitchOutDefault + "," + PointCodeDefault, ","))

                '********Offset Line for C3:D3
                'Defining the Polyline of DitchCD 
                Dim DitchCD As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(2))
                ' Sloped back: P4 is at P0's level with a run of H/hoSlope past P3 (0.5 with the
                ' default index 1). The bottom P2–P3 and the back face P3–P4 are each offset by
                ' +T*m. That sign is the reverse of the wall side, because here the offset goes
                ' outward from known inner faces, while there it went inward from the known outer
                ' face.
                Dim DitchDE As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(3))
                Dim DitchEF As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(4))

                Dim p2 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                p2.AddVertexAt(0, DitchCD, 0, 0, 0)
                p2.AddVertexAt(1, DitchDE, 0, 0, 0)

                'Offset the Polyline DitchCD
                Dim off_cur1 As DBObjectCollection = p2.GetOffsetCurves(PavementThickness * side_multiplier)

                'Offseted Polyline DitchCD
                Dim PlyOffsetedLine1 As Polyline = off_cur1(0)
                Dim DitchCD1_xy As Point2d = PlyOffsetedLine1.GetPoint2dAt(0)
                Dim DitchDE2_xy As Point2d = PlyOffsetedLine1.GetPoint2dAt(1)



                '********Offset Line for D3:E3
                'Defining the Polyline of DitchED 
                Dim p4 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                p4.AddVertexAt(0, DitchDE, 0, 0, 0)
                p4.AddVertexAt(1, DitchEF, 0, 0, 0)

                'Offset the Polyline DitchDE
                Dim off_cur2 As DBObjectCollection = p4.GetOffsetCurves(PavementThickness * side_multiplier)

                'Offseted Polyline DitchED
                Dim PlyOffsetedLine2 As Polyline = off_cur2(0)
                Dim DitchDE1_xy As Point2d = PlyOffsetedLine2.GetPoint2dAt(0)
                Dim DitchEF2_xy As Point2d = PlyOffsetedLine2.GetPoint2dAt(1)


                Dim pline3 As PointInMem
                Dim oCol2 As Point3dCollection = New Point3dCollection()


                ' The two offset lines, extended, meet at P6, the outer lining corner under P3.
                PlyOffsetedLine2.IntersectWith(PlyOffsetedLine1, Intersect.ExtendBoth, oCol2, IntPtr.Zero, IntPtr.Zero)

                ' VerticalCaps 0 takes the end of the offset back face, the point square to the
                ' slope from P4. Otherwise a vertical line dropped from P4 meets that face
                ' directly below P4. At slope 1.0 with T 0.33, the first point is about 0.23
                ' across and down, and the second is about 0.47 straight down.
                If DitchIn_VSlope_Pt = 0 Then

                    Dim pline6 As PointInMem

                    pline6 = ConvertAutoCADPoint2dToCivil3dPoint(DitchEF2_xy)

                    '*****Add Vertex 5
                    pointDitch(5) = points.Add(pline6.Offset, pline6.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                Else

                    'Line perpendiculer
                    Dim DitchEF2_y As Point2d = New Point2d(DitchEF.X, DitchEF.Y - 100)
                    Dim p6 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                    p6.AddVertexAt(0, DitchEF, 0, 0, 0)
                    p6.AddVertexAt(1, DitchEF2_y, 0, 0, 0)


                    Dim pline5 As PointInMem
                    Dim oCol3 As Point3dCollection = New Point3dCollection()


                    p6.IntersectWith(PlyOffsetedLine2, Intersect.ExtendBoth, oCol3, IntPtr.Zero, IntPtr.Zero)

                    Dim pline6 As New Point2d(oCol3(0).X, oCol3(0).Y)
                    pline5 = ConvertAutoCADPoint2dToCivil3dPoint(pline6)

                    '*****Add Vertex 5
                    pointDitch(5) = points.Add(pline5.Offset, pline5.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                End If

                ' P6 comes from the corner intersection computed before the cap choice.
                Dim pline4 As New Point2d(oCol2(0).X, oCol2(0).Y)
                pline3 = ConvertAutoCADPoint2dToCivil3dPoint(pline4)

                '*****Add Vertex 6
                pointDitch(6) = points.Add(pline3.Offset, pline3.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

            End If

            '***Definition of Links
            linkDitch(0) = links.Add(pointDitch(0), pointDitch(1), FDOTSAUtilities.FormatCodes(pointCodeTop, ","))
            ' The inner wall face carries only the Ditch code.
            linkDitch(1) = links.Add(pointDitch(1), pointDitch(2), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))
            ' The channel bottom gets the top codes, so it joins the lining tops in the top
            ' surface.
            linkDitch(2) = links.Add(pointDitch(2), pointDitch(3), FDOTSAUtilities.FormatCodes(pointCodeTop, ","))
            ' The back face carries the slope list, which holds the top codes plus the slope
            ' codes.
            linkDitch(3) = links.Add(pointDitch(3), pointDitch(4), FDOTSAUtilities.FormatCodes(pointCodeSlope, ","))
            linkDitch(4) = links.Add(pointDitch(4), pointDitch(5), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))
            ' On a vertical back, P5–P6 is the outer side face and gets Ditch. On a sloped back,
            ' P5–P6 runs along the outer slope and takes the bottom codes, like P6–P7.
            If SlopeOfBack = 0 Then
                linkDitch(5) = links.Add(pointDitch(5), pointDitch(6), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))
            Else
                linkDitch(5) = links.Add(pointDitch(5), pointDitch(6), FDOTSAUtilities.FormatCodes(pointCodeBottom, ","))
            End If

            linkDitch(6) = links.Add(pointDitch(6), pointDitch(7), FDOTSAUtilities.FormatCodes(pointCodeBottom, ","))
            ' Closes the ring back to P0, so the eight links form one closed loop for the shape.
            linkDitch(7) = links.Add(pointDitch(7), pointDitch(0), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))

        Else

            ' Other insertion: P0 is the back-side top corner (DitchOut), and the ring runs the
            ' other way. It goes down the back face to P1, across the bottom to P2, up the wall
            ' side to P3 and P4, then around the outside through P5, P6 and P7.
            pointDitch(0) = points.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(pointCodeDitchOutDefault + "," + PointCodeDefault, ","))
            ' Subtracting H/−hoSlope adds H/hoSlope, so P1 is at depth H with a run of 0.5 for the
            ' default index 1 and H 0.5. This side has no vertical-back case.
            pointDitch(1) = points.Add(pointDitch(0).Offset - ((PavementDitchHeight / -hoSlope) * side_multiplier), pointDitch(0).Elevation - PavementDitchHeight, FDOTSAUtilities.FormatCodes(pointCodeFlowlineOutDefault + "," + PointCodeDefault, ","))
            ' P2 is the wall-side flowline, one bottom width further along.
            pointDitch(2) = points.Add(pointDitch(1).Offset + (DitchBottomWidth * side_multiplier), pointDitch(1).Elevation, FDOTSAUtilities.FormatCodes(pointCodeFlowlineInDefault + "," + PointCodeDefault, ","))

            ' Vertical wall: P3 rises from P2 to P0's level, P4 steps across by the lining
            ' thickness and carries DitchIn, and P5 drops to depth H + T.
            If SlopeOfWall = 0 Then
                '*****Add Vertex 3
                pointDitch(3) = points.Add(pointDitch(2).Offset, pointDitch(0).Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                '*****Add Vertex 4
                pointDitch(4) = points.Add(pointDitch(3).Offset + (PavementThickness * side_multiplier), pointDitch(3).Elevation, FDOTSAUtilities.FormatCodes(pointCodeDitchInDefault + "," + PointCodeDefault, ","))

                '*****Add Vertex 5
                pointDitch(5) = points.Add(pointDitch(4).Offset, pointDitch(4).Elevation - (PavementThickness + PavementDitchHeight), FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

            Else
                '*****Add Vertex 3
                pointDitch(3) = points.Add(pointDitch(2).Offset + ((PavementDitchHeight / insSlope) * side_multiplier), pointDitch(0).Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

                'Defining the Polyline of DitchDC
                Dim DitchCD3 As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(2))
                ' Sloped wall: P3 is at P0's level with a run of H/insSlope past P2. The inner
                ' face P3 to P2 is offset by the lining thickness to give the outer face, and
                ' where that face crosses the level line P0–P3 is P4. P5 then goes down the outer
                ' face by depth H + T, back toward P0.
                Dim DitchDE3 As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(3))

                Dim p3 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                p3.AddVertexAt(0, DitchDE3, 0, 0, 0)
                p3.AddVertexAt(1, DitchCD3, 0, 0, 0)

                'Offset the Polyline DitchDC
                Dim off_cur4 As DBObjectCollection = p3.GetOffsetCurves(-PavementThickness * side_multiplier)

                'Offseted Polyline DitchDC
                Dim PlyOffsetedLine5 As Polyline = off_cur4(0)

                'Defining the Polyline of DitchAD
                Dim DitchABW As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(0))
                Dim pABWH As New Point2d(DitchABW.X + 100, DitchABW.Y)


                Dim p7 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                p7.AddVertexAt(0, DitchABW, 0, 0, 0)
                p7.AddVertexAt(1, DitchDE3, 0, 0, 0)

                Dim pline As PointInMem
                Dim oCol As Point3dCollection = New Point3dCollection()

                ' The first intersection becomes P4, which carries both the Ditch and DitchIn
                ' codes.
                PlyOffsetedLine5.IntersectWith(p7, Intersect.ExtendBoth, oCol, IntPtr.Zero, IntPtr.Zero)

                Dim pline1 As New Point2d(oCol(0).X, oCol(0).Y)
                pline = ConvertAutoCADPoint2dToCivil3dPoint(pline1)

                ' Add Vertex D
                pointDitch(4) = points.Add(pline.Offset, pline.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault + "," + pointCodeDitchInDefault, ","))


                '*****Add Vertex 5
                pointDitch(5) = points.Add(pointDitch(4).Offset - ((PavementDitchHeight + PavementThickness) / insSlope) * side_multiplier, pointDitch(4).Elevation - (PavementDitchHeight + PavementThickness), FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))
            End If

            '********Offset Line for A5:B5
            'Defining the Polyline of DitchAB 
            Dim DitchAB As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(0))
            ' Shared by both wall cases: the bottom P2 to P1 and the back face P1 to P0 are each
            ' offset by the lining thickness, and their crossing is P6, the outer corner under P1.
            Dim DitchBC As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(1))
            Dim DitchCD As Point2d = ConvertCivil3dPointToAutoCADPoint2d(pointDitch(2))

            Dim p1 As New Autodesk.AutoCAD.DatabaseServices.Polyline
            p1.AddVertexAt(0, DitchCD, 0, 0, 0)
            p1.AddVertexAt(1, DitchBC, 0, 0, 0)

            'Offset the Polyline DitchCD By Width And offset Curves
            Dim off_cur As DBObjectCollection = p1.GetOffsetCurves(-PavementThickness * side_multiplier)

            'Offseted Polyline DitchCD
            Dim PlyOffsetedLine As Polyline = off_cur(0)


            'Offset Line for A5:B5
            Dim p2 As New Autodesk.AutoCAD.DatabaseServices.Polyline
            p2.AddVertexAt(0, DitchBC, 0, 0, 0)
            p2.AddVertexAt(1, DitchAB, 0, 0, 0)

            'Offset the Polyline DitchAB
            Dim off_cur1 As DBObjectCollection = p2.GetOffsetCurves(-PavementThickness * side_multiplier)
            Dim PlyOffsetedLine1 As Polyline = off_cur1(0)
            ' On the offset back face, vertex 0 is the image of P1 and vertex 1 the image of P0.
            ' The latter is the square-offset candidate for P7.
            Dim DitchAB1_xy As Point2d = PlyOffsetedLine1.GetPoint2dAt(0)
            Dim DitchBC2_xy As Point2d = PlyOffsetedLine1.GetPoint2dAt(1)

            Dim pline3 As PointInMem
            Dim oCol2 As Point3dCollection = New Point3dCollection()


            PlyOffsetedLine1.IntersectWith(PlyOffsetedLine, Intersect.ExtendBoth, oCol2, IntPtr.Zero, IntPtr.Zero)

            Dim pline4 As New Point2d(oCol2(0).X, oCol2(0).Y)
            pline3 = ConvertAutoCADPoint2dToCivil3dPoint(pline4)

            '*****Add Vertex 6
            pointDitch(6) = points.Add(pline3.Offset, pline3.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))


            ' VerticalCaps picks P7 as in the Insertion 0 case: either the square offset point or
            ' the point directly below P0 on the offset back face.
            If DitchIn_VSlope_Pt = 0 Then

                Dim pline9 As PointInMem
                pline9 = ConvertAutoCADPoint2dToCivil3dPoint(DitchBC2_xy)
                pointDitch(7) = points.Add(pline9.Offset, pline9.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

            Else
                'Line perpendiculer
                Dim p6 As New Autodesk.AutoCAD.DatabaseServices.Polyline
                p6.AddVertexAt(0, DitchAB, 0, 0, 0)
                Dim DitchAB2_y As Point2d = New Point2d(DitchAB.X, DitchAB.Y - 100)
                p6.AddVertexAt(1, DitchAB2_y, 0, 0, 0)


                Dim pline8 As PointInMem
                Dim oCol4 As Point3dCollection = New Point3dCollection()


                p6.IntersectWith(PlyOffsetedLine1, Intersect.ExtendBoth, oCol4, IntPtr.Zero, IntPtr.Zero)

                Dim pline10 As New Point2d(oCol4(0).X, oCol4(0).Y)
                pline8 = ConvertAutoCADPoint2dToCivil3dPoint(pline10)

                pointDitch(7) = points.Add(pline8.Offset, pline8.Elevation, FDOTSAUtilities.FormatCodes(PointCodeDefault, ","))

            End If
            '***Definition of Links
            linkDitch(0) = links.Add(pointDitch(0), pointDitch(1), FDOTSAUtilities.FormatCodes(pointCodeSlope, ","))
            ' Coding follows the Insertion 0 pattern. The back face gets the slope list; the
            ' bottom and the wall-side lining top get the top list. The inner and outer wall faces
            ' and the back cap get Ditch, and the two outer links P5–P6 and P6–P7 get the bottom
            ' codes.
            linkDitch(1) = links.Add(pointDitch(1), pointDitch(2), FDOTSAUtilities.FormatCodes(pointCodeTop, ","))

            linkDitch(2) = links.Add(pointDitch(2), pointDitch(3), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))

            linkDitch(3) = links.Add(pointDitch(3), pointDitch(4), FDOTSAUtilities.FormatCodes(pointCodeTop, ","))

            linkDitch(4) = links.Add(pointDitch(4), pointDitch(5), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))

            linkDitch(5) = links.Add(pointDitch(5), pointDitch(6), FDOTSAUtilities.FormatCodes(pointCodeBottom, ","))
            linkDitch(6) = links.Add(pointDitch(6), pointDitch(7), FDOTSAUtilities.FormatCodes(pointCodeBottom, ","))
            linkDitch(7) = links.Add(pointDitch(7), pointDitch(0), FDOTSAUtilities.FormatCodes(linkCodeDefault, ","))
        End If

        ' The eight links, in ring order, form the single closed shape, which always takes the
        ' Ditch code.
        shapeDrain = shapes.Add(linkDitch, Codes.Ditch.Code)                          'Definition of Shape

    End Sub

    ''' <summary>
    ''' Maps a corridor point's offset to X and its elevation to Y, so AutoCAD polyline geometry can
    ''' work in the section plane.
    ''' </summary>
    Private Function ConvertCivil3dPointToAutoCADPoint2d(point As Point) As Point2d

        Dim pointret As New Point2d(point.Offset, point.Elevation)
        Return pointret
    End Function

    ''' <summary>
    ''' Inverse mapping: X becomes the offset and Y the elevation of a PointInMem, whose values
    ''' DrawImplement passes to points.Add to create the real point.
    ''' </summary>
    Private Function ConvertAutoCADPoint2dToCivil3dPoint(point2d As Point2d) As PointInMem

        Dim pointinmem As New PointInMem()
        pointinmem.Offset = point2d.X
        pointinmem.Elevation = point2d.Y
        Return pointinmem
    End Function

#End Region

End Class
