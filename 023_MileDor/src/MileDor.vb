Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' Curb subassembly: builds a five-point curb cross-section and, when BaseDepth is positive, a
''' four-point base below it. All offsets are measured from the insertion point, and sideFactor
''' mirrors them.
''' </summary>
Public Class MileDor
    Inherits SATemplate
    ' Constants for default values
    Private Const SideDefault As Integer = 0
    Private Const InsertionPointDefault As Integer = 0
    Private Const WidthOfCurbDefault As Double = 1.5
    Private Const FlowlineWidthDefault As Double = 0.8333
    Private Const BackCurbHeightDefault As Double = 0.75
    Private Const LipCurbHeightDefault As Double = 0.583
    Private Const FlowlineHeightDefault As Double = 0.5
    Private Const BaseDepthDefault As Double = 0.667
    Private Const BaseExtensionDefault As Double = 0.333
    ' Default values for point and link codes
    Private PointCodeFlowLineDefault As String = Codes.Flowline_Gutter.Code
    Private PointCodeLipDefault As String = Codes.Flange.Code
    Private PointCodeBackDefault As String = Codes.BackCurb.Code
    Private PointCodeBottomInsideDefault As String = Codes.BottomCurb.Code
    Private PointCodeBottomOutsideDefault As String = Codes.BottomCurb.Code
    Private LinkCodeTopDefault As String = Codes.TopCurb.Code
    Private LinkCodeBottomDefault As String = Codes.BottomCurb.Code
    Private LinkCodeDefault As String = Codes.Curb.Code
    Private ShapeCodeCurbDefault As String = Codes.Curb.Code
    Private PointCodeBottomInsideBaseDefault As String = Codes.Base_Inside.Code
    Private PointCodeBottomOutsideBaseDefault As String = Codes.Base_Outside.Code
    Private LinkCodeDatumDefault As String = Codes.Datum.Code
    ''' <summary>
    ''' These fallbacks are used when a string parameter cannot be read. PointCodeBaseDefault and
    ''' LinkCodeBaseDefault have no matching parameter, so the base top points and base links always
    ''' get these codes.
    ''' </summary>
    Private LinkCodeBaseDefault As String = Codes.Base.Code
    Private ShapeCodeBaseDefault As String = Codes.Base.Code
    Private PointCodeBaseDefault As String = Codes.Base.Code

    'Values for input parameters
    ' Default values for input parameters
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        ' The base parameters are registered first, then this subassembly's own. The names added
        ' here are the keys DrawImplement reads back.
        MyBase.GetInputParametersImplement(corridorState)

        With corridorState.ParamsLong
            .Add("Side", SideDefault)
            .Add("InsertionPoint", InsertionPointDefault)
        End With

        'Add the width and height parameters
        With corridorState.ParamsDouble
            .Add("WidthOfCurb", WidthOfCurbDefault)
            .Add("FlowlineWidth", FlowlineWidthDefault)
            .Add("BackCurbHeight", BackCurbHeightDefault)
            .Add("LipCurbHeight", LipCurbHeightDefault)
            .Add("FlowlineHeight", 0.5)
            .Add("BaseDepth", BaseDepthDefault)
            .Add("BaseExtension", BaseExtensionDefault)
        End With

        'Add the single aspect modifyable codes
        With corridorState.ParamsString
            .Add("PointCodeFlowLine", Codes.Flowline_Gutter.Code)
            .Add("PointCodeLip", Codes.Flange.Code)
            .Add("PointCodeBack", Codes.BackCurb.Code)
            .Add("PointCodeBottomInside", Codes.BottomCurb.Code)
            .Add("PointCodeBottomOutside", Codes.BottomCurb.Code)
            .Add("LinkCodeTop", Codes.TopCurb.Code)
            .Add("LinkCodeBottom", Codes.BottomCurb.Code)
            .Add("ShapeCodeCurb", Codes.Curb.Code)
            .Add("PointCodeBottomInsideBase", Codes.Base_Inside.Code)
            .Add("PointCodeBottomOutsideBase", Codes.Base_Outside.Code)
            .Add("LinkCodeDatum", Codes.Datum.Code)
            .Add("ShapeCodeBase", Codes.Base.Code)
        End With
    End Sub

    'Add Points, Links, and Shapes 
    'Draw addes the points links and shapes that will create a curb assembly.
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        'Points  links and shapes collection
        Dim preAllignmentPoints As PointCollection = corridorState.Points
        Dim preAllignmentLinks As LinkCollection = corridorState.Links
        Dim preAllignmentShapes As ShapeCollection = corridorState.Shapes
        'Collects the parameters to be pasted into the subassembly
        Dim longParameters As ParamLongCollection = corridorState.ParamsLong
        Dim drawDoubleParameters As ParamDoubleCollection = corridorState.ParamsDouble
        Dim drawStringParameters As ParamStringCollection = corridorState.ParamsString

        ' Declare variables for parameters 
        Dim side, insertionPoint As Integer
        ' +1 draws offsets to the right and -1 to the left. Every horizontal step below is
        ' multiplied by it, so one geometry serves both sides.
        Dim sideFactor As Double
        Dim widthOfCurb, flowlineWidth, backHeight, lipHeight, flowlineHeight, baseDepth, baseExtension As Double
        Dim pointCodeFlowLine, pointCodeLip, pointCodeBack, pointCodeBottomInside, pointCodeBottomOutside As String
        Dim linkCodeTop, linkCodeBottom, shapeCodeCurb As String
        Dim pointCodeBaseInside, pointCodeBaseOutside, linkCodeDatum, shapeCodeBase As String
        'Collecting input parameters

        'Parameters input from user 
        Try
            ' Each read falls back to its constant if the lookup throws. A parameter that is
            ' missing or unreadable therefore still gives a drawable value.
            side = longParameters.Value("Side")
        Catch ex As System.Exception
            side = SideDefault
        End Try
        Try
            insertionPoint = longParameters.Value("InsertionPoint")
        Catch ex As System.Exception
            insertionPoint = InsertionPointDefault
        End Try

        'Set sidefactor for left or right 
        'Right side = 0, left side = 1
        If side = 1 Then
            ' Only 1 mirrors to the left. Any other stored value, including out-of-range ones,
            ' draws to the right.
            sideFactor = -1.0
        Else
            sideFactor = 1.0
        End If

        'Gets distance and height values from user 
        Try
            widthOfCurb = drawDoubleParameters.Value("WidthOfCurb")
        Catch ex As System.Exception
            widthOfCurb = WidthOfCurbDefault
        End Try
        Try
            flowlineWidth = drawDoubleParameters.Value("FlowlineWidth")
        Catch ex As System.Exception
            flowlineWidth = FlowlineWidthDefault
        End Try
        Try
            backHeight = drawDoubleParameters.Value("BackCurbHeight")
        Catch ex As System.Exception
            backHeight = BackCurbHeightDefault
        End Try
        Try
            lipHeight = drawDoubleParameters.Value("LipCurbHeight")
        Catch ex As System.Exception
            lipHeight = LipCurbHeightDefault
        End Try
        Try
            flowlineHeight = drawDoubleParameters.Value("FlowlineHeight")
        Catch ex As System.Exception
            flowlineHeight = FlowlineHeightDefault
        End Try
        Try
            baseDepth = drawDoubleParameters.Value("BaseDepth")
        Catch ex As System.Exception
            baseDepth = BaseDepthDefault
        End Try
        Try
            baseExtension = drawDoubleParameters.Value("BaseExtension")
        Catch ex As System.Exception
            baseExtension = BaseExtensionDefault
        End Try

        ' Try-Catch block for reading parameters
        Try
            pointCodeFlowLine = drawStringParameters.Value("PointCodeFlowLine")
        Catch ex As Exception
            pointCodeFlowLine = PointCodeFlowLineDefault
        End Try

        Try
            pointCodeLip = drawStringParameters.Value("PointCodeLip")
        Catch ex As Exception
            pointCodeLip = PointCodeLipDefault
        End Try

        Try
            pointCodeBack = drawStringParameters.Value("PointCodeBack")
        Catch ex As Exception
            pointCodeBack = PointCodeBackDefault
        End Try

        Try
            pointCodeBottomInside = drawStringParameters.Value("PointCodeBottomInside")
        Catch ex As Exception
            pointCodeBottomInside = PointCodeBottomInsideDefault
        End Try

        Try
            pointCodeBottomOutside = drawStringParameters.Value("PointCodeBottomOutside")
        Catch ex As Exception
            pointCodeBottomOutside = PointCodeBottomOutsideDefault
        End Try

        Try
            linkCodeTop = drawStringParameters.Value("LinkCodeTop")
        Catch ex As Exception
            linkCodeTop = LinkCodeTopDefault
        End Try

        Try
            linkCodeBottom = drawStringParameters.Value("LinkCodeBottom")
        Catch ex As Exception
            linkCodeBottom = LinkCodeBottomDefault
        End Try

        Try
            shapeCodeCurb = drawStringParameters.Value("ShapeCodeCurb")
        Catch ex As Exception
            shapeCodeCurb = ShapeCodeCurbDefault
        End Try

        Try
            pointCodeBaseInside = drawStringParameters.Value("PointCodeBottomInsideBase")
        Catch ex As Exception
            pointCodeBaseInside = PointCodeBottomInsideBaseDefault
        End Try

        Try
            pointCodeBaseOutside = drawStringParameters.Value("PointCodeBottomOutsideBase")
        Catch ex As Exception
            pointCodeBaseOutside = PointCodeBottomOutsideBaseDefault
        End Try

        Try
            linkCodeDatum = drawStringParameters.Value("LinkCodeDatum")
        Catch ex As Exception
            linkCodeDatum = LinkCodeDatumDefault
        End Try

        Try
            shapeCodeBase = drawStringParameters.Value("ShapeCodeBase")
        Catch ex As Exception
            shapeCodeBase = ShapeCodeBaseDefault
        End Try


        'Display Warning messages 
        Dim warningFound As Boolean = False
        ' All five checks run before the exit, so every bad dimension is reported in one pass, and
        ' then nothing is drawn. BaseDepth and BaseExtension are not checked. A BaseDepth of zero
        ' or less only leaves out the base.
        If widthOfCurb <= 0.0 Then

            RecordWarning(corridorState, CorridorError.BadCalculation, " :Width of curb should be > 0", corridorState.CurrentSubassemblyName)

            warningFound = True

        End If

        If flowlineWidth <= 0.0 Then

            RecordWarning(corridorState, CorridorError.BadCalculation, " :Flowline width should be > 0", corridorState.CurrentSubassemblyName)

            warningFound = True

        End If

        If backHeight <= 0.0 Then
            RecordWarning(corridorState, CorridorError.BadCalculation, " :Back of curb height should be > 0", corridorState.CurrentSubassemblyName)

            warningFound = True

        End If

        If lipHeight <= 0.0 Then
            RecordWarning(corridorState, CorridorError.BadCalculation, " :Lip of curb height should be > 0", corridorState.CurrentSubassemblyName)

            warningFound = True

        End If

        If flowlineHeight <= 0.0 Then
            RecordWarning(corridorState, CorridorError.BadCalculation, " :Flowline height should be > 0", corridorState.CurrentSubassemblyName)

            warningFound = True
        End If


        ' Exit subroutine if warning is found
        If warningFound Then Exit Sub

        'possible points that are needed for the curb and base 
        Dim points(4) As Autodesk.Civil.DatabaseServices.Point
        Dim links(4) As Autodesk.Civil.DatabaseServices.Link

        ' The curb uses all five slots as a closed ring of links. The base ring has four.
        Dim basePoints(4) As Autodesk.Civil.DatabaseServices.Point
        Dim baseLinks(3) As Autodesk.Civil.DatabaseServices.Link

        ' Starting point of the curb
        If Not insertionPoint = 1 Then
            'Insertion point = Top of the curb 
            points(0) = preAllignmentPoints.Add(0.0, 0.0, FormatCodes(pointCodeLip, ",")) 'Flangeline/Lip of curb, x down elevaiton changes
            ' Lip insertion, right side, defaults: p0 (0, 0), p1 (0, -0.583), p2 (1.5, -0.583), p3
            ' (1.5, 0.167).
            points(1) = preAllignmentPoints.Add(points(0).Offset, points(0).Elevation - lipHeight, FormatCodes(pointCodeBottomInside, ",")) ' Bottom in of curb ,y down 
            points(2) = preAllignmentPoints.Add(points(1).Offset + widthOfCurb * sideFactor, points(1).Elevation, FormatCodes(pointCodeBottomOutside, ",")) ' Bottom out of curb, x down y down
            points(3) = preAllignmentPoints.Add(points(2).Offset, points(2).Elevation + backHeight, FormatCodes(pointCodeBack, ",")) ' back of the curb , y up 
            ' The flowline elevation is taken from the curb bottom (points(2)), not from the back
            ' top. The offset places it flowlineWidth from the lip. With defaults: 1.5 - (1.5 -
            ' 0.8333) = 0.8333, and elevation -0.583 + 0.5 = -0.083.
            points(4) = preAllignmentPoints.Add(points(3).Offset - (widthOfCurb - flowlineWidth) * sideFactor, points(2).Elevation + flowlineHeight, FormatCodes(pointCodeFlowLine, ","))


            'links from pre alignemnt points 
            links(0) = preAllignmentLinks.Add(points(0), points(1), FormatCodes(LinkCodeDefault, ","))

            If baseDepth > 0.0 Then
                'if basedepth is greater than 0, curb bottom is at the bottom of the base
                links(1) = preAllignmentLinks.Add(points(1), points(2), FormatCodes(LinkCodeDefault, ","))
            Else
                'If the base is not drawn, draw datum.
                'Move the base extension link
                'This is important to keep the base extension link connected 
                'This case is important if his curb is only use for for a paramter of a widening assembly. 
                links(1) = preAllignmentLinks.Add(points(1), points(2), FormatCodes(linkCodeBottom & "," & linkCodeDatum, ","))
            End If

            links(2) = preAllignmentLinks.Add(points(2), points(3), FormatCodes(LinkCodeDefault, ","))
            links(3) = preAllignmentLinks.Add(points(3), points(4), FormatCodes(linkCodeTop, ","))
            ' This closes the ring back to points(0). The shape is built from the links in array
            ' order, p0→p1→p2→p3→p4→p0.
            links(4) = preAllignmentLinks.Add(points(4), points(0), FormatCodes(linkCodeTop, ","))

            Dim curbshape As Autodesk.Civil.DatabaseServices.Shape
            curbshape = preAllignmentShapes.Add(links, FormatCodes(shapeCodeCurb, ","))


            'BASE
            'If base depth is greater than 0 create base and base shape
            If baseDepth > 0.0 Then
                'base points were left to distinguish the points should be constructed from the bottom of the base
                basePoints(0) = preAllignmentPoints.Add(points(1).Offset, points(1).Elevation, FormatCodes(PointCodeBaseDefault, ",")) 'top of the base relative to curb 
                ' The base hangs from the curb bottom at the lip and reaches baseExtension past
                ' the back. With defaults: (0, -0.583), (0, -1.25), (1.833, -1.25), (1.833,
                ' -0.583).
                basePoints(1) = preAllignmentPoints.Add(basePoints(0).Offset, basePoints(0).Elevation - baseDepth, FormatCodes(pointCodeBaseInside, ",")) 'buttom in of the curb 
                basePoints(2) = preAllignmentPoints.Add(basePoints(1).Offset + (widthOfCurb + baseExtension) * sideFactor, basePoints(1).Elevation, FormatCodes(pointCodeBaseOutside, ",")) 'button out , x down y down 
                basePoints(3) = preAllignmentPoints.Add(basePoints(2).Offset, basePoints(0).Elevation, PointCodeBaseDefault) 'top of the curb relative to base 

                'baseline link 
                baseLinks(0) = preAllignmentLinks.Add(basePoints(0), basePoints(1), FormatCodes(LinkCodeBaseDefault, ","))
                ' When a base exists, the datum code goes on the base bottom rather than the curb
                ' bottom. The datum then follows the lowest surface in both branches.
                baseLinks(1) = preAllignmentLinks.Add(basePoints(1), basePoints(2), FormatCodes(linkCodeDatum & "," & LinkCodeBaseDefault, ","))
                baseLinks(2) = preAllignmentLinks.Add(basePoints(2), basePoints(3), FormatCodes(LinkCodeBaseDefault, ","))
                baseLinks(3) = preAllignmentLinks.Add(basePoints(3), basePoints(0), FormatCodes(LinkCodeBaseDefault, ","))

                Dim baseShape As Autodesk.Civil.DatabaseServices.Shape
                baseShape = preAllignmentShapes.Add(baseLinks, FormatCodes(shapeCodeBase, ","))
            End If


        Else
            'case back of curb

            'Insertion Point = Base of the back of curb 
            points(0) = preAllignmentPoints.Add(0.0, 0.0, FormatCodes(pointCodeBack, ",")) 'top of back of curb
            ' Back insertion, right side, defaults: p0 (0, 0), p1 (0, -0.75), p2 (1.5, -0.75), p3
            ' (1.5, -0.167). The lip is now on the far side, so the bottom inside and outside
            ' codes swap ends.
            points(1) = preAllignmentPoints.Add(points(0).Offset, points(0).Elevation - backHeight, FormatCodes(pointCodeBottomOutside, ",")) ' bottom out of back curb 
            points(2) = preAllignmentPoints.Add(points(1).Offset + widthOfCurb * sideFactor, points(1).Elevation, FormatCodes(pointCodeBottomInside, ",")) ' bottom in of curb 
            points(3) = preAllignmentPoints.Add(points(2).Offset, points(2).Elevation + lipHeight, FormatCodes(pointCodeLip, ",")) ' lip of the curb , y up, flangeline 
            ' This steps back from the lip by flowlineWidth, which again leaves the flowline
            ' flowlineWidth from the lip. With defaults: offset 1.5 - 0.8333 = 0.6667, and
            ' elevation -0.75 + 0.5 = -0.25.
            points(4) = preAllignmentPoints.Add(points(3).Offset - flowlineWidth * sideFactor, points(2).Elevation + flowlineHeight, FormatCodes(pointCodeFlowLine, ","))

            'links from pre alignemnt points 
            links(0) = preAllignmentLinks.Add(points(0), points(1), FormatCodes(LinkCodeDefault, ","))

            If baseDepth > 0.0 Then
                'if basedepth is greater than 0, curb bottom is at the bottom of the base
                links(1) = preAllignmentLinks.Add(points(1), points(2), FormatCodes(LinkCodeDefault, ","))
            Else
                'If the base is not drawn any, draw datum.
                'Move the base extension link
                'This is important to keep the base extension link connected 
                'This case is important if his curb is only use for for a paramter of a widening assembly. 
                links(1) = preAllignmentLinks.Add(points(1), points(2), FormatCodes(linkCodeBottom & "," & linkCodeDatum, ","))
            End If
            links(2) = preAllignmentLinks.Add(points(2), points(3), FormatCodes(LinkCodeDefault, ","))
            links(3) = preAllignmentLinks.Add(points(3), points(4), FormatCodes(linkCodeTop, ","))
            links(4) = preAllignmentLinks.Add(points(4), points(0), FormatCodes(linkCodeTop, ","))

            Dim curbshape As Autodesk.Civil.DatabaseServices.Shape
            curbshape = preAllignmentShapes.Add(links, FormatCodes(shapeCodeCurb, ","))

            ' if base depth is greater than 0 create base and base shape
            If baseDepth > 0.0 Then
                'base points were left to distinguish the points should be constructed from the bottom of the base
                basePoints(0) = preAllignmentPoints.Add(points(1).Offset - baseExtension * sideFactor, points(1).Elevation, FormatCodes(PointCodeBaseDefault, ",")) 'top of the base relative to curb 
                ' The base outside and inside codes are swapped relative to the lip branch. They
                ' follow which end faces the back of curb.
                basePoints(1) = preAllignmentPoints.Add(basePoints(0).Offset, basePoints(0).Elevation - baseDepth, FormatCodes(pointCodeBaseOutside, ",")) 'buttom in of the curb 
                ' The elevation is recomputed from basePoints(0) and comes out equal to
                ' basePoints(1).Elevation, so the base bottom stays level.
                basePoints(2) = preAllignmentPoints.Add(basePoints(1).Offset + (widthOfCurb + baseExtension) * sideFactor, basePoints(0).Elevation - baseDepth, FormatCodes(pointCodeBaseInside, ",")) 'button out , x down y down 
                basePoints(3) = preAllignmentPoints.Add(basePoints(2).Offset, basePoints(0).Elevation, FormatCodes(PointCodeBaseDefault, ",")) 'top of the curb relative to base 

                'baseline link 
                baseLinks(0) = preAllignmentLinks.Add(basePoints(0), basePoints(1), FormatCodes(LinkCodeBaseDefault, ","))
                baseLinks(1) = preAllignmentLinks.Add(basePoints(1), basePoints(2), FormatCodes(linkCodeDatum & "," & LinkCodeBaseDefault, ","))
                baseLinks(2) = preAllignmentLinks.Add(basePoints(2), basePoints(3), FormatCodes(LinkCodeBaseDefault, ","))
                baseLinks(3) = preAllignmentLinks.Add(basePoints(3), basePoints(0), FormatCodes(LinkCodeBaseDefault, ","))

                Dim baseShape As Autodesk.Civil.DatabaseServices.Shape
                baseShape = preAllignmentShapes.Add(baseLinks, FormatCodes(shapeCodeBase, ","))

            End If

        End If
    End Sub

End Class
