' Marks a point in a corridor assembly where processing can be halted. GetInputParametersImplement
' declares a side, a stop flag and a layout width and grade, which DrawImplement reads back with
' defaults. In Layout mode it draws only a preview: a hidden origin point linked to a point
' LayoutWidth out on the chosen side, plus an X of two crossing links there when StopProcessing is
' 1. In other modes it adds no geometry and, when StopProcessing is nonzero, records an
' informational StopProcessing corridor error.
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.Settings
Imports Autodesk.AutoCAD.EditorInput


Public Class PELTELINStopProcessing
    Inherits PELTELINSubAssemblyUtilities.SATemplate

    ''' <summary>
    ''' Side 1 mirrors the layout geometry to negative offsets; every other value draws to the
    ''' positive side.
    ''' </summary>
    Const SideDefault As Integer = 0
    Const StopProcessingDefault As Integer = 0
    Const LayoutWidthDefault As Double = 12.0
    Const LayoutGradeDefault As Double = 1.0


    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
    End Sub
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetInputParametersImplement(corridorState)
        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong

        ParamsLong.Add("Side", SideDefault)
        ParamsLong.Add("StopProcessing", StopProcessingDefault)

        ParamsDouble.Add("LayoutWidth", LayoutWidthDefault)
        ParamsDouble.Add("LayoutGrade", LayoutGradeDefault)


    End Sub
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        Dim ParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim ParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim Points As PointCollection = corridorState.Points
        Dim Links As LinkCollection = corridorState.Links
        Dim Shapes As ShapeCollection = corridorState.Shapes

        Dim wkDb As Database = HostApplicationServices.WorkingDatabase
        Dim tm As TransactionManager = wkDb.TransactionManager

        Dim side As Long
        Try
            side = ParamsLong.Value("Side")
        Catch
            side = SideDefault
        End Try
        Dim StopProcessing As Long
        Try
            StopProcessing = ParamsLong.Value("StopProcessing")
        Catch
            StopProcessing = StopProcessingDefault
        End Try
        Dim LayoutWidth As Double
        Try
            LayoutWidth = ParamsDouble.Value("LayoutWidth")
        Catch
            LayoutWidth = LayoutWidthDefault
        End Try
        Dim LayoutGrade As Double
        Try
            LayoutGrade = ParamsDouble.Value("LayoutGrade")
        Catch
            LayoutGrade = LayoutGradeDefault
        End Try

        ' The width must be positive, so a zero or negative value is reported and replaced by the
        ' default of 12.
        If LayoutWidth <= 0.0 Then
            PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "Layout Width", "ConditionalHorizontalTarget")
            LayoutWidth = LayoutWidthDefault
        End If

        Dim tempID As ObjectId
        Dim BeginPoint As New PointInMem


        ' With the default width of 12, barLength is 2.4, and each arm of the X reaches barLength
        ' / 5 = 0.48 from the layout point in both offset and elevation.
        Dim barLength As Double = LayoutWidth / 5

        Call PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, tempID, BeginPoint)

        ' m flips the sign of every horizontal distance, so one set of formulas serves both sides.
        Dim m As Double = 1.0
        If side = 1 Then m = -1.0

        If corridorState.Mode = CorridorMode.Layout Then

            Dim launchPoint As Point = Points.Add(0.0, 0.0)
            launchPoint.IsHidden = True
            ' The absolute grade makes the preview always rise: width 12 and grade 1 give (12, 12)
            ' on side 0 and (-12, 12) on side 1.
            Dim layoutPoint As Point = Points.Add(m * LayoutWidth, LayoutWidth * Math.Abs(LayoutGrade))

            Dim opNewPoints(1) As Point
            opNewPoints(0) = launchPoint
            opNewPoints(1) = layoutPoint

            Dim opNewLinks(1) As Link
            opNewLinks(0) = Links.Add(opNewPoints)

            If StopProcessing = 1 Then
                ' p1 to p2 and p4 to p3 form the two diagonals of an X centred on layoutPoint,
                ' signalling that processing stops there.
                Dim p1 As Point = Points.Add((layoutPoint.Offset - m * barLength / 5.0), (layoutPoint.Elevation + barLength / 5.0))
                Dim p2 As Point = Points.Add((layoutPoint.Offset + m * barLength / 5.0), (layoutPoint.Elevation - barLength / 5.0))
                Links.Add(p1, p2)
                Dim p4 As Point = Points.Add((layoutPoint.Offset + m * barLength / 5.0), (layoutPoint.Elevation + barLength / 5.0))
                Dim p3 As Point = Points.Add((layoutPoint.Offset - m * barLength / 5.0), (layoutPoint.Elevation - barLength / 5.0))
                Links.Add(p4, p3)
            End If

        Else
            ' A zero flag leaves the subassembly without effect; any nonzero value records the
            ' StopProcessing error at Information level.
            If StopProcessing = 0 Then Exit Sub
            corridorState.RecordError(CorridorError.StopProcessing, CorridorErrorLevel.Information, "", "StopProcessing", False)
        End If

    End Sub
End Class
