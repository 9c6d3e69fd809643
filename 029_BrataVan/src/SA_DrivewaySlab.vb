' Two corridor subassemblies that each draw one closed driveway slab as four points, four links
' and a "Driveway" shape in the cross-section. Each class registers an offset target name and its
' input parameters, then DrawImplement reads Side to get a horizontal sign and works out the
' slab's width, back rise and thickness. In layout mode fixed or table values are drawn directly.
' Otherwise the origin comes from FDOTSAUtilities.GetAlignmentAndOrigin, and an optional offset
' target replaces the width with the measured distance to it. The first class takes its dimensions
' from a DrivewayType table; the second reads them from parameters and slopes its top.
Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific

''' <summary>
''' Draws a slab whose width, back rise and thickness come from the integer DrivewayType parameter.
''' An offset target can override the width when not in layout mode.
''' </summary>
Public Class BelteVexSlab1
    Inherits SATemplate

    ''' <summary>
    ''' Side 0 maps to CivilSide = 1 in DrawImplement, so by default the slab extends toward
    ''' positive offsets.
    ''' </summary>
    Private Const SideDefault As Integer = 0

    ''' <summary>
    ''' Type 0 has no Case of its own and falls to Case Else: width 7, rise 1, thickness 0.5.
    ''' </summary>
    Private Const DrivewayTypeDefault As Integer = 0

    ''' <summary>
    ''' DrivewayThickness is read only for types 254 and 255, where it replaces the table thickness.
    ''' </summary>
    Private Const DrivewayThicknessDefault As Double = 0.5
    Private Const DrivewayPad1OffsetDefault As Double = 10.0
    Private Const DrivewayPad1SlopeDefault As Double = 0.02

    Private CodeLinkDatumDefault As String = Codes.Datum.Code

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' "Slab1OffsetTarget" must match the name DrawImplement looks up in ParamsOffsetTarget, or the
    ''' target is never found and the table width is used.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        'Get all lists of Parameters
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim newLogicalNames As Autodesk.Civil.Runtime.ParamLong
        newLogicalNames = ParamsLong.Add("Slab1OffsetTarget", Autodesk.Civil.Runtime.ParamLogicalNameType.OffsetTarget)
        newLogicalNames.DisplayName = "Back of Slab 1 Offset Target"
        newLogicalNames = ParamsLong.Add("Slab1ElevationTarget", Autodesk.Civil.Runtime.ParamLogicalNameType.ElevationTarget)
        newLogicalNames.DisplayName = "Back of Slab 1 Elevation Target"
    End Sub

    ''' <summary>
    ''' Parameter names registered here are the keys DrawImplement reads back. Renaming one here
    ''' without renaming it there sends the draw step to its fallback value.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        'Get all lists of Parameters
        Dim ParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim ParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        ParamsDouble.Add("DrivewayThickness", DrivewayThicknessDefault)
        ParamsDouble.Add("DrivewayPad1Offset", DrivewayPad1OffsetDefault)
        ParamsDouble.Add("DrivewayPad1Slope", DrivewayPad1SlopeDefault)
        ParamsLong.Add("Side", SideDefault)
        ParamsLong.Add("DrivewayType", DrivewayTypeDefault)
    End Sub

    Protected Overrides Sub DrawImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        'Get all lists of Parameters
        Dim ParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim ParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        'Get all lists of Geometry Collections
        Dim Points As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points
        Dim Links As Autodesk.Civil.DatabaseServices.LinkCollection = corridorState.Links
        Dim Shapes As Autodesk.Civil.DatabaseServices.ShapeCollection = corridorState.Shapes

        Dim ParamsOffsetTarget As Autodesk.Civil.Runtime.ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        Dim ParamsElevationTarget As Autodesk.Civil.Runtime.ParamElevationTargetCollection = corridorState.ParamsElevationTarget

        ' A missing or unreadable Side falls back to 0, the same as the default, so the slab is
        ' drawn on the positive side.
        Dim CAD_Side As Integer
        Try
            CAD_Side = ParamsLong.Value("Side")
        Catch ex As System.Exception
            CAD_Side = 0 'should always be the case but paramLong won't find it
        End Try
        Dim CivilSide As Integer
        ' Only 0 gives +1; every other Side value, not just 1, flips the slab to negative offsets.
        If CAD_Side = 0 Then CivilSide = 1 Else CivilSide = -1

        Dim DrivewayType As Integer
        Try
            DrivewayType = ParamsLong.Value("DrivewayType")
        Catch ex As System.Exception
            DrivewayType = DrivewayTypeDefault 'should always be the case but paramLong won't find it
        End Try
        Dim slope2 As Double
        Dim slope1 As Double
        Dim lengthPad1 As Double
        ' lengthPad2 is an Integer, so the back top point can only rise by whole units. The table
        ' uses 0 or 1.
        Dim lengthPad2 As Integer
        ' lengthPad1 is the horizontal width and lengthPad2 the rise of the back top point. slope1
        ' is used below as the vertical thickness between Top and Datum points. Example: type 6 on
        ' Side 0 gives points (0,0), (8,1), (8,0.5), (0,-0.5).
        Select Case DrivewayType
            Case 1
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 2
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 3
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 4
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 5
                lengthPad1 = 7
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.079
            Case 6
                lengthPad1 = 8
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.073
            Case 7
                lengthPad1 = 9
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.067
            Case 8
                lengthPad1 = 10
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.063
            Case 9
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 10
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 11
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 12
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.088
            Case 13
                lengthPad1 = 8
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.073
            Case 14
                lengthPad1 = 9
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.067
            Case 15
                lengthPad1 = 10
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.063
            Case 16
                lengthPad1 = 7
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.085
            Case 17
                lengthPad1 = 7
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.087
            Case 18
                lengthPad1 = 7
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.09
            Case 19
                lengthPad1 = 7
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.092
            Case 20
                lengthPad1 = 8
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.086
            Case 21
                lengthPad1 = 9
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.082
            Case 22
                lengthPad1 = 10
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.077
            Case 23
                lengthPad1 = 10
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.08
            Case 24
                lengthPad1 = 10
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.082
            Case 25
                lengthPad1 = 5
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.099
            Case 26
                lengthPad1 = 5
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.099
            Case 27
                lengthPad1 = 6
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.099
            Case 28
                lengthPad1 = 5
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.099
            Case 29
                lengthPad1 = 5
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.099
            Case 30
                lengthPad1 = 5
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.099
            Case 31
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.094
            Case 32
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.097
            Case 33
                lengthPad1 = 6
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.099
            Case 34
                lengthPad1 = 3
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.142
            Case 35
                lengthPad1 = 4
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.116
            Case 36
                lengthPad1 = 3
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.142
            Case 37
                lengthPad1 = 4
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.116
            Case 38
                lengthPad1 = 4
                lengthPad2 = 0
                slope1 = 0.5
                slope2 = 0.125
            Case 39
                lengthPad1 = 5
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.11
            ' Types 254 and 255 have zero width and zero rise, so all four points lie on the
            ' vertical at offset 0. Only the thickness varies, taken from DrivewayThickness with
            ' 0.5 if the read fails.
            Case 254
                lengthPad1 = 0
                lengthPad2 = 0
                Try
                    slope1 = ParamsDouble.Value("DrivewayThickness")
                Catch ex As Exception
                    slope1 = 0.5
                End Try
                slope2 = 0.2 * CivilSide
            Case 255
                lengthPad1 = 0
                lengthPad2 = 0
                Try
                    slope1 = ParamsDouble.Value("DrivewayThickness")
                Catch ex As Exception
                    slope1 = 0.5
                End Try
                slope2 = 0.2 * CivilSide
            ' Any type not listed, including the default 0 and negative values, gets the same
            ' dimensions as type 5.
            Case Else
                lengthPad1 = 7
                lengthPad2 = 1
                slope1 = 0.5
                slope2 = 0.079
        End Select
        Dim pts(4) As Autodesk.Civil.DatabaseServices.Point
        ' The four links form the closed loop 0→1→2→3→0 that Shapes.Add needs to build the area.
        ' Array slots 0 to 3 are all filled before the shape is added.
        Dim lnk(3) As Autodesk.Civil.DatabaseServices.Link
        Dim shp As Autodesk.Civil.DatabaseServices.Shape
        ' Layout mode draws the table geometry directly, with no alignment lookup and no target.
        If corridorState.Mode = Autodesk.Civil.Runtime.CorridorMode.Layout Then
            pts(0) = Points.Add(0.0, 0.0, "Top")
            pts(1) = Points.Add(lengthPad1 * CivilSide, lengthPad2, "Top")
            pts(2) = Points.Add(lengthPad1 * CivilSide, lengthPad2 - slope1, "Datum")
            pts(3) = Points.Add(0.0, 0.0 - slope1, "Datum")
            ' The top link gets both codes, passed as one comma-separated string for
            ' FDOTSAUtilities.FormatCodes to split.
            lnk(0) = Links.Add(pts(0), pts(1), FDOTSAUtilities.FormatCodes("Top, DrivewaySlopeLabel", ","))
            lnk(1) = Links.Add(pts(1), pts(2), "Datum")
            lnk(2) = Links.Add(pts(2), pts(3), "Datum")
            lnk(3) = Links.Add(pts(3), pts(0), "Datum")
            shp = Shapes.Add(lnk, "Driveway")
        Else
            Dim feature As Autodesk.AutoCAD.DatabaseServices.ObjectId
            Dim SACL As New Autodesk.Civil.DatabaseServices.PointInMem
            ' feature and SACL are filled in by this call: the alignment id and the subassembly
            ' origin, whose Offset and Station are used below.
            FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, feature, SACL)
            Dim localDb As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
            Dim localTm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = localDb.TransactionManager
            Dim Alignment As Autodesk.Civil.DatabaseServices.Alignment =
                CType(localTm.GetObject(feature, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False), Autodesk.Civil.DatabaseServices.Alignment)

            Dim SlabOffsetTarget As Autodesk.Civil.DatabaseServices.WidthOffsetTarget = Nothing
            Dim OMoffset As Double = SACL.Offset
            Dim OMElevation As Double = SACL.Elevation
            Dim TOMoffset As Double
            Dim TOMElevation As Double
            Dim TOMSlope As Double
            ' The table width is signed here, before the target check, so it is already correct if
            ' no target is assigned.
            lengthPad1 = lengthPad1 * CivilSide

            ' Any exception while reading or resolving the target is swallowed, and the
            ' side-signed table width stays in use.
            Try
                SlabOffsetTarget = ParamsOffsetTarget.Value("Slab1OffsetTarget")
                If SlabOffsetTarget IsNot Nothing Then
                    If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(feature, SACL.Station,
                                                            SlabOffsetTarget, CAD_Side,
                                                            TOMoffset, TOMElevation, TOMSlope) Then
                        ' lengthPad1 keeps the fractional distance: a target at 22.6 from an
                        ' origin at 10.0 gives 12.6. The sign of the difference decides which
                        ' way the slab extends.
                        lengthPad1 = TOMoffset - OMoffset
                    Else
                        ' When a target is assigned but the helper reports failure, the method
                        ' returns before any point is added, so no slab is drawn at this station.
                        Return
                    End If
                End If
            Catch ex As Exception
            End Try

            'assemble corridor shape
            pts(0) = Points.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes("Top", ","))
            ' Without a target, the table width was already signed by CivilSide. With a target,
            ' the direction comes only from TOMoffset - OMoffset.
            pts(1) = Points.Add(lengthPad1, lengthPad2, "Top")
            ' The bottom corners sit exactly slope1 below the top corners. With type 0 on Side 0
            ' and no target, (7,1) pairs with (7,0.5).
            pts(2) = Points.Add(lengthPad1, lengthPad2 - slope1, "Datum")
            pts(3) = Points.Add(0.0, 0.0 - slope1, "Datum")
            ' Same point, link and shape order as in layout mode, so both modes produce the same
            ' shape structure.
            lnk(0) = Links.Add(pts(0), pts(1), FDOTSAUtilities.FormatCodes("Top,DrivewaySlopeLabel", ","))
            lnk(1) = Links.Add(pts(1), pts(2), "Datum")
            lnk(2) = Links.Add(pts(2), pts(3), "Datum")
            lnk(3) = Links.Add(pts(3), pts(0), "Datum")
            shp = Shapes.Add(lnk, "Driveway")
        End If

    End Sub


End Class

''' <summary>
''' Draws a slab whose top slopes from the origin, with thickness, slope and width read from
''' parameters. An offset target can override the width when not in layout mode.
''' </summary>
Public Class BelteVexSlab2
    Inherits SATemplate

    Private Const SideDefault As Integer = 0

    ''' <summary>
    ''' Defaults give a slab 0.5 thick and 5 wide, whose back top corner rises 0.1 above the origin
    ''' (5 × 0.02).
    ''' </summary>
    Private Const DrivewayThicknessDefault As Double = 0.5
    Private Const DrivewayPad2OffsetDefault As Double = 5.0
    Private Const DrivewayPad2SlopeDefault As Double = 0.02

    Private CodeLinkDatumDefault As String = Codes.Datum.Code

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only an offset target is registered. The rise comes from the slope rather than from an
    ''' elevation target.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        'Get all lists of Parameters
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim newLogicalNames As Autodesk.Civil.Runtime.ParamLong
        newLogicalNames = ParamsLong.Add("Slab2OffsetTarget", Autodesk.Civil.Runtime.ParamLogicalNameType.OffsetTarget)
        newLogicalNames.DisplayName = "Back of Slab 2 Offset Target"
    End Sub

    ''' <summary>
    ''' DrivewayPad2Offset is the width and DrivewayPad2Slope the top slope; DrawImplement reads
    ''' both only outside layout mode. DrivewayThickness is read in both modes.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        'Get all lists of Parameters
        Dim ParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim ParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        ParamsDouble.Add("DrivewayThickness", DrivewayThicknessDefault)
        ParamsDouble.Add("DrivewayPad2Offset", DrivewayPad2OffsetDefault)
        ParamsDouble.Add("DrivewayPad2Slope", DrivewayPad2SlopeDefault)
        ParamsLong.Add("Side", SideDefault)
    End Sub

    Protected Overrides Sub DrawImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        'Get all lists of Parameters
        Dim ParamsDouble As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim ParamsString As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString

        'Get all lists of Geometry Collections
        Dim Points As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points
        Dim Links As Autodesk.Civil.DatabaseServices.LinkCollection = corridorState.Links
        Dim Shapes As Autodesk.Civil.DatabaseServices.ShapeCollection = corridorState.Shapes

        Dim ParamsOffsetTarget As Autodesk.Civil.Runtime.ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
        Dim ParamsElevationTarget As Autodesk.Civil.Runtime.ParamElevationTargetCollection = corridorState.ParamsElevationTarget

        Dim CAD_Side As Integer
        Try
            CAD_Side = ParamsLong.Value("Side")
        Catch ex As System.Exception
            CAD_Side = 0 'should always be the case but paramLong won't find it
        End Try
        Dim CivilSide As Integer
        ' Same mapping as the first class: 0 gives +1, any other Side value gives -1.
        If CAD_Side = 0 Then CivilSide = 1 Else CivilSide = -1

        Dim slope2 As Double
        Dim thickness2 As Double
        Dim lengthPad2 As Double

        ' Each value has its own fallback, so one failed read does not reset the others.
        Try
            thickness2 = ParamsDouble.Value("DrivewayThickness")
        Catch ex As Exception
            thickness2 = DrivewayThicknessDefault
        End Try
        Try
            slope2 = ParamsDouble.Value("DrivewayPad2Slope")
        Catch ex As Exception
            slope2 = DrivewayPad2SlopeDefault
        End Try

        Try
            lengthPad2 = ParamsDouble.Value("DrivewayPad2Offset")
        Catch ex As Exception
            lengthPad2 = DrivewayPad2OffsetDefault
        End Try

        Dim pts(4) As Autodesk.Civil.DatabaseServices.Point
        Dim lnk(3) As Autodesk.Civil.DatabaseServices.Link
        Dim shp As Autodesk.Civil.DatabaseServices.Shape

        ' Layout mode ignores the slope and width parameters and draws a fixed width of 6 with a
        ' 0.12 rise. Example with Side 1 and thickness 0.5: (0,0), (-6,0.12), (-6,-0.38),
        ' (0,-0.5).
        If corridorState.Mode = Autodesk.Civil.Runtime.CorridorMode.Layout Then
            pts(0) = Points.Add(0.0, 0.0, "Top")
            pts(1) = Points.Add(6 * CivilSide, 0.12, "Top")
            pts(2) = Points.Add(6 * CivilSide, 0.12 - thickness2, "Datum")
            pts(3) = Points.Add(0.0, 0.0 - thickness2, "Datum")
            lnk(0) = Links.Add(pts(0), pts(1), FDOTSAUtilities.FormatCodes("Top, DrivewaySlopeLabel", ","))
            lnk(1) = Links.Add(pts(1), pts(2), "Datum")
            lnk(2) = Links.Add(pts(2), pts(3), "Datum")
            lnk(3) = Links.Add(pts(3), pts(0), "Datum")
            shp = Shapes.Add(lnk, "Driveway")
        Else
            Dim feature As Autodesk.AutoCAD.DatabaseServices.ObjectId
            Dim SACL As New Autodesk.Civil.DatabaseServices.PointInMem
            ' The alignment and origin are needed only for the target distance. Without a target,
            ' the geometry depends only on the parameters.
            FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, feature, SACL)
            Dim localDb As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
            Dim localTm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = localDb.TransactionManager
            Dim Alignment As Autodesk.Civil.DatabaseServices.Alignment =
                CType(localTm.GetObject(feature, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False), Autodesk.Civil.DatabaseServices.Alignment)

            ' elev stays 0, so the back top height is just the slope times the signed width,
            ' relative to the origin.
            Dim elev As Double = 0.0
            Dim SlabOffsetTarget As Autodesk.Civil.DatabaseServices.WidthOffsetTarget = Nothing
            ' The width is signed by side here. A resolved target below replaces it with a
            ' difference whose sign comes from the geometry alone.
            Dim lengthPad1 As Double = lengthPad2 * CivilSide
            Dim OMoffset As Double = SACL.Offset
            Dim TOMoffset As Double
            Dim TOMElevation As Double
            Dim TOMSlope As Double

            ' As in the first class, a failed or missing target read is swallowed and the signed
            ' parameter width is kept.
            Try
                SlabOffsetTarget = ParamsOffsetTarget.Value("Slab2OffsetTarget")
                If SlabOffsetTarget IsNot Nothing Then
                    ' Example: origin offset -2 and target offset -14 on Side 1 give lengthPad1 =
                    ' -12. The rise is then 0.02 × -1 × -12 = 0.24.
                    If FDOTSAUtilities.CalcAlignmentOffsetToThisAlignment(feature, SACL.Station,
                                                            SlabOffsetTarget, CAD_Side,
                                                            TOMoffset, TOMElevation, TOMSlope) Then
                        ' With Double arithmetic the offset difference keeps its fraction.
                        lengthPad1 = TOMoffset - OMoffset
                    Else
                        ' A target that cannot be resolved leaves the station without any slab
                        ' geometry, because the method returns before the points are added.
                        Return
                    End If
                End If

            Catch ex As Exception

            End Try
            pts(0) = Points.Add(0.0, 0.0, "Top")
            ' Example: slope 0.02, Side 0, width 5 puts the back top corner at (5, 0.1). On
            ' another side it is at (-5, 0.1).
            pts(1) = Points.Add(lengthPad1, elev + slope2 * CivilSide * lengthPad1, "Top")
            ' The back bottom point sits thickness2 below the back top point, so the slab keeps a
            ' constant depth along the sloped top. Example: width 5, slope 0.02, thickness 0.5
            ' gives (5,-0.4).
            pts(2) = Points.Add(lengthPad1, elev + (slope2 * CivilSide * lengthPad1 - thickness2), "Datum")
            ' The front bottom point hangs thickness2 straight below the origin.
            pts(3) = Points.Add(0.0, 0.0 - thickness2, "Datum")
            ' Links run 0→1→2→3→0 so that the shape closes. Only the top link carries the slope
            ' label code.
            lnk(0) = Links.Add(pts(0), pts(1), FDOTSAUtilities.FormatCodes("Top, DrivewaySlopeLabel", ","))
            lnk(1) = Links.Add(pts(1), pts(2), "Datum")
            lnk(2) = Links.Add(pts(2), pts(3), "Datum")
            lnk(3) = Links.Add(pts(3), pts(0), "Datum")
            shp = Shapes.Add(lnk, "Driveway")
        End If

    End Sub


End Class
