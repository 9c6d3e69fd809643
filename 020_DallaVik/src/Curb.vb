' Builds a curb cross-section, with an optional rectangular base beneath it, as corridor points,
' links and shapes. GetInputParametersImplement registers the side, insertion point, curb type,
' base size and code parameters with their defaults. DrawImplement reads them back and falls back
' to the same defaults whenever a read throws. The curb type picks fixed profile dimensions, the
' side sets the sign of every horizontal step, and the insertion point decides whether drawing
' starts at the flowline point or at the back point. Five points joined in a closed loop of five
' links make the curb shape, and a nonzero base depth adds four more points and links for a base
' shape below it.
Option Explicit On

Public Class Curb
    Inherits SATemplate

    ''' <summary>
    ''' Fixed profile sizes for one curb type, filled by the CurbType selection in DrawImplement.
    ''' Face is set there but never read when the points are placed.
    ''' </summary>
    Public Structure CurbDimensions
        Dim Front As Double
        Dim Bottom As Double
        Dim Back As Double
        Dim Top As Double
        Dim TopDep As Double
        Dim Face As Double
    End Structure

    ''' <summary>
    ''' Fallback values used in two places: when the parameters are registered, and when
    ''' DrawImplement cannot read a parameter back from the corridor state.
    ''' </summary>
    Const SideDefault As Integer = 0
    Const InsertionPointDefault As Integer = 0
    Const CurbTypeDefault As Integer = 0
    Const BaseDepthDefault As Double = 0.667
    Const BaseExtensionDefault As Double = 0.333

    ''' <summary>
    ''' Fallback codes used by DrawImplement when a string parameter is missing. The bottom inside
    ''' and bottom outside points both default to the same BottomCurb code.
    ''' </summary>
    Private CodePointFlowLineDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Flowline_Gutter.Code
    Private CodePointFaceDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Face_Curb.Code
    Private CodePointBackDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.BackCurb.Code
    Private CodePointBottomInsideDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.BottomCurb.Code
    Private CodePointBottomOutsideDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.BottomCurb.Code
    Private CodeLinkTopDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.TopCurb.Code
    Private CodeShapeCurbDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Curb.Code

    Private CodePointBottomInsideBaseDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base_Inside.Code
    Private CodePointBottomOutsideBaseDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base_Outside.Code
    Private CodeLinkDatumDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Datum.Code
    Private CodeShapeBaseDefault As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base.Code

    ''' <summary>
    ''' Registers every input with its default value. The string defaults are taken straight from
    ''' the Codes entries rather than from the fields above, but they hold the same values.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim longs As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        longs.Add("Side", SideDefault)
        longs.Add("InsertionPoint", InsertionPointDefault)
        longs.Add("CurbType", CurbTypeDefault)
        Dim doubles As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        doubles.Add("BaseDepth", BaseDepthDefault)
        doubles.Add("BaseExtension", BaseExtensionDefault)
        Dim strings As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString
        strings.Add("CodePointFlowLine", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Flowline_Gutter.Code)
        strings.Add("CodePointFace", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Face_Curb.Code)
        strings.Add("CodePointBack", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.BackCurb.Code)
        strings.Add("CodePointBottomInside", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.BottomCurb.Code)
        strings.Add("CodePointBottomOutside", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.BottomCurb.Code)
        strings.Add("CodePointBottomInsideBase", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base_Inside.Code)
        strings.Add("CodePointBottomOutsideBase", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base_Outside.Code)
        strings.Add("CodeLinkTop", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.TopCurb.Code)
        strings.Add("CodeLinkDatum", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Datum.Code)
        strings.Add("CodeShapeCurb", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Curb.Code)
        strings.Add("CodeShapeBase", PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base.Code)
    End Sub
    ''' <summary>
    ''' Reads the parameters, picks the curb dimensions, then adds points, links and shapes to the
    ''' corridor state. Each point offset or elevation is taken from a point added earlier, so the
    ''' order of the points.Add calls matters.
    ''' </summary>
    Protected Overrides Sub DrawImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        'define the variables
        'These are the properties
        '------------------------
        Dim points As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points
        Dim links As Autodesk.Civil.DatabaseServices.LinkCollection = corridorState.Links
        Dim shapes As Autodesk.Civil.DatabaseServices.ShapeCollection = corridorState.Shapes
        Dim longs As Autodesk.Civil.Runtime.ParamLongCollection = corridorState.ParamsLong
        Dim doubles As Autodesk.Civil.Runtime.ParamDoubleCollection = corridorState.ParamsDouble
        Dim strings As Autodesk.Civil.Runtime.ParamStringCollection = corridorState.ParamsString
        '-------------------
        Dim Side As Integer
        Dim InsertionPoint As Integer
        Dim CurbType As Integer
        Dim BaseDepth As Double
        Dim BaseExtension As Double
        Dim CodePointFlowLine As String
        Dim CodePointFace As String
        Dim CodePointBack As String
        Dim CodePointBottomInside As String
        Dim CodePointBottomOutside As String
        Dim CodeLinkTop As String
        Dim CodeShapeCurb As String

        Dim CodePointBottomInsideBase As String
        Dim CodePointBottomOutsideBase As String
        Dim CodeLinkDatum As String
        Dim CodeShapeBase As String

        'get paramlong input parameters
        '------------------------------
        Try
            ' Each read is wrapped on its own, so a missing or unreadable parameter only resets
            ' that one value to its default and does not affect the others.
            Side = longs.Value("Side")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            Side = SideDefault
        End Try
        Try
            InsertionPoint = longs.Value("InsertionPoint")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            InsertionPoint = InsertionPointDefault
        End Try
        Try
            CurbType = longs.Value("CurbType")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CurbType = CurbTypeDefault
        End Try
        ' Sign applied to every horizontal step. Side 1 gives -1, which mirrors the section to
        ' negative offsets; every other value, including 0, gives +1.
        Dim Behind As Double
        If Side = 1 Then
            Behind = -1
        Else
            Behind = 1
        End If

        'get double input parameters
        '---------------------------
        Try
            ' Any nonzero BaseDepth draws the base, including a negative one, which would place
            ' the base bottom above the curb bottom. Zero skips the base entirely.
            BaseDepth = doubles.Value("BaseDepth")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            BaseDepth = BaseDepthDefault
        End Try
        Try
            BaseExtension = doubles.Value("BaseExtension")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            BaseExtension = BaseExtensionDefault
        End Try

        'get string input parameters
        '---------------------------
        Try
            ' The code strings are used as read; when one is missing the matching field default is
            ' used instead.
            CodePointFlowLine = strings.Value("CodePointFlowLine")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointFlowLine = CodePointFlowLineDefault
        End Try
        Try
            CodePointFace = strings.Value("CodePointFace")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointFace = CodePointFaceDefault
        End Try
        Try
            CodePointBack = strings.Value("CodePointBack")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointBack = CodePointBackDefault
        End Try
        Try
            CodePointBottomInside = strings.Value("CodePointBottomInside")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointBottomInside = CodePointBottomInsideDefault
        End Try
        Try
            CodePointBottomOutside = strings.Value("CodePointBottomOutside")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointBottomOutside = CodePointBottomOutsideDefault
        End Try
        Try
            CodePointBottomInsideBase = strings.Value("CodePointBottomInsideBase")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointBottomInsideBase = CodePointBottomInsideBaseDefault
        End Try
        Try
            CodePointBottomOutsideBase = strings.Value("CodePointBottomOutsideBase")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodePointBottomOutsideBase = CodePointBottomOutsideBaseDefault
        End Try
        Try
            CodeLinkTop = strings.Value("CodeLinkTop")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodeLinkTop = CodeLinkTopDefault
        End Try
        Try
            CodeLinkDatum = strings.Value("CodeLinkDatum")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodeLinkDatum = CodeLinkDatumDefault
        End Try
        Try
            CodeShapeCurb = strings.Value("CodeShapeCurb")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodeShapeCurb = CodeShapeCurbDefault
        End Try
        Try
            CodeShapeBase = strings.Value("CodeShapeBase")
        Catch ex As Exception
            'Property is not define on corridor state, set default value
            CodeShapeBase = CodeShapeBaseDefault
        End Try

        'Get the current Database
        Dim cDb As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
        Dim cTransMan As Autodesk.AutoCAD.DatabaseServices.TransactionManager = cDb.TransactionManager

        ' Left at zero for every field when CurbType is neither 0 nor 1. In that case the points
        ' are still added, but many of them share the same position.
        Dim CurbDim As CurbDimensions

        ' Indexes 0 to 4 hold the five curb points and the five links that close the loop from
        ' point 0 back to point 0.
        Dim Point(4) As Autodesk.Civil.DatabaseServices.Point
        Dim Link(4) As Autodesk.Civil.DatabaseServices.Link

        ' Indexes 0 to 3 hold the base points and links. PointBase(0) reuses a curb point, so only
        ' three new points are added.
        Dim PointBase(3) As Autodesk.Civil.DatabaseServices.Point
        Dim LinkBase(3) As Autodesk.Civil.DatabaseServices.Link

        ' Case 0 gives Front about 1.083, Bottom 0.75, Back 1.5, Top 0.75 and TopDep 0.25. Case 1
        ' gives Front 1.0, Bottom about 0.667, Back 1.5, Top 0.5 and TopDep 0.
        Select Case CurbType
            Case 0
                CurbDim.Front = 13.0 / 12.0
                CurbDim.Bottom = 9 / 12.0
                CurbDim.Back = 1.5
                CurbDim.Top = 9 / 12.0
                CurbDim.TopDep = 3 / 12.0
                CurbDim.Face = 5 / 12.0
            Case 1
                CurbDim.Front = 1.0
                CurbDim.Bottom = 8 / 12.0
                CurbDim.Back = 1.5
                CurbDim.Top = 0.5
                CurbDim.TopDep = 0.0
                CurbDim.Face = 0.5
        End Select


        ' Case 0 anchors the flowline at the origin and walks down, across, up the back and back
        ' over the top. Case 1 anchors the back point at the origin and walks the other way.
        Select Case InsertionPoint

            Case 0

                ' Worked example for CurbType 0 and Side 0: the points are P0 (0, 0), P1 (0,
                ' -1.083), P2 (0.75, -1.083), P3 (0.75, 0.417) and P4 (0, 0.167). The face point
                ' ends directly above the flowline because Top equals Bottom.
                Point(0) = points.Add(0.0, 0.0, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointFlowLine, ","))
                Point(1) = points.Add(Point(0).Offset, Point(0).Elevation - CurbDim.Front, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomInside, ","))
                Point(2) = points.Add(Point(1).Offset + CurbDim.Bottom * Behind, Point(1).Elevation, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomOutside, ","))
                Point(3) = points.Add(Point(2).Offset, Point(2).Elevation + CurbDim.Back, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBack, ","))
                Point(4) = points.Add(Point(3).Offset - CurbDim.Top * Behind, Point(3).Elevation - CurbDim.TopDep, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointFace, ","))

                Link(0) = links.Add(Point(0), Point(1), "")
                ' The bottom link carries the datum code only when there is no base. Otherwise the
                ' base's own bottom link takes that code, so the datum always runs along the
                ' lowest edge.
                If BaseDepth <> 0.0 Then Link(1) = links.Add(Point(1), Point(2), "") Else Link(1) = links.Add(Point(1), Point(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkDatum, ","))

                Link(2) = links.Add(Point(2), Point(3), "")
                Link(3) = links.Add(Point(3), Point(4), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkTop, ","))
                ' Both top links, from back to face and from face to flowline, get the top code.
                Link(4) = links.Add(Point(4), Point(0), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkTop, ","))

                'Base
                '----
                If BaseDepth <> 0.0 Then
                    ' The base hangs from the curb's inside bottom corner. With the defaults this
                    ' gives PB1 (1.083, -1.083), PB2 (1.083, -1.75) and PB3 (0, -1.75) in the
                    ' worked example.
                    PointBase(0) = Point(1)
                    ' The base reaches past the outer bottom corner by BaseExtension in the Behind
                    ' direction. The point is added with an empty code.
                    PointBase(1) = points.Add(Point(2).Offset + BaseExtension * Behind, Point(2).Elevation, "")
                    PointBase(2) = points.Add(PointBase(1).Offset, PointBase(1).Elevation - BaseDepth, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomOutsideBase, ","))
                    PointBase(3) = points.Add(PointBase(0).Offset, PointBase(0).Elevation - BaseDepth, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomInsideBase, ","))

                    LinkBase(0) = links.Add(PointBase(0), PointBase(1), "")
                    LinkBase(1) = links.Add(PointBase(1), PointBase(2), "")
                    LinkBase(2) = links.Add(PointBase(2), PointBase(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkDatum, ","))
                    LinkBase(3) = links.Add(PointBase(3), PointBase(0), "")
                End If

            Case 1

                ' Worked example for CurbType 0 and Side 0: the points are P0 (0, 0), P1 (0,
                ' -1.5), P2 (0.75, -1.5), P3 (0.75, -0.417) and P4 (0.75, -0.25).
                Point(0) = points.Add(0.0, 0.0, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBack, ","))
                Point(1) = points.Add(Point(0).Offset, Point(0).Elevation - CurbDim.Back, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomOutside, ","))
                Point(2) = points.Add(Point(1).Offset + CurbDim.Bottom * Behind, Point(1).Elevation, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomInside, ","))
                Point(3) = points.Add(Point(2).Offset, Point(2).Elevation + CurbDim.Front, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointFlowLine, ","))
                ' Unlike case 0, the face point is measured from the back point P0 instead of the
                ' previous point, which keeps the top step tied to the anchor.
                Point(4) = points.Add(Point(0).Offset + CurbDim.Top * Behind, Point(0).Elevation - CurbDim.TopDep, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointFace, ","))

                Link(0) = links.Add(Point(0), Point(1), "")
                ' Same datum rule as in case 0: the datum code goes on the bottom link only when
                ' no base is drawn.
                If BaseDepth <> 0.0 Then Link(1) = links.Add(Point(1), Point(2), "") Else Link(1) = links.Add(Point(1), Point(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkDatum, ","))

                Link(2) = links.Add(Point(2), Point(3), "")
                Link(3) = links.Add(Point(3), Point(4), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkTop, ","))
                Link(4) = links.Add(Point(4), Point(0), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkTop, ","))

                'Base
                '----
                If BaseDepth <> 0.0 Then
                    ' Here Point(1) is the bottom outside corner, so the base starts under the
                    ' back point. With the defaults this gives PB1 (1.083, -1.5), PB2 (1.083,
                    ' -2.167) and PB3 (0, -2.167) in the worked example.
                    PointBase(0) = Point(1)
                    PointBase(1) = points.Add(Point(2).Offset + BaseExtension * Behind, Point(2).Elevation, "")
                    PointBase(2) = points.Add(PointBase(1).Offset, PointBase(1).Elevation - BaseDepth, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomOutsideBase, ","))
                    PointBase(3) = points.Add(PointBase(0).Offset, PointBase(0).Elevation - BaseDepth, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodePointBottomInsideBase, ","))

                    LinkBase(0) = links.Add(PointBase(0), PointBase(1), "")
                    LinkBase(1) = links.Add(PointBase(1), PointBase(2), "")
                    LinkBase(2) = links.Add(PointBase(2), PointBase(3), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeLinkDatum, ","))
                    LinkBase(3) = links.Add(PointBase(3), PointBase(0), "")
                End If

        End Select

        Dim Shape As Autodesk.Civil.DatabaseServices.Shape

        ' The shape is built from the whole five-link array. This relies on the links forming a
        ' closed loop, so adding or removing a curb point means updating both arrays and the link
        ' chain.
        Shape = shapes.Add(Link, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeShapeCurb, ","))

        ' Must use the same test as the base drawing above; otherwise LinkBase would still hold
        ' empty entries when the shape is added.
        If BaseDepth <> 0.0 Then
            Shape = shapes.Add(LinkBase, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(CodeShapeBase, ","))
        End If

    End Sub

End Class
