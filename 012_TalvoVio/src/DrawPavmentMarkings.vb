Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Microsoft.VisualBasic.ControlChars

Public Class DrawPavmentMarkings
    Inherits Draw

    ''' <summary>
    ''' Supplies, through PavementPayItem, the layer name, description and result buffer for the
    ''' inside line; perpendicular cross lines also take their layer and xdata from this marking.
    ''' </summary>
    Public Property InsidePavementMarking As PavementMarking
    Public Property OutsidePavementMarking As PavementMarking
    Public Property InsideOffsetCurve As Curve
    Public Property OutsideOffsetCurve As Curve
    ''' <summary>
    ''' Spacing between the two parallel lines when both markings are set; in perpendicular mode it
    ''' is the along-curve spacing between the two cross lines.
    ''' </summary>
    Public Property DistanceBetweenStripes As Double
    Public Property StartOnStripe As Boolean
    ''' <summary>
    ''' When true, PlaceStriping draws lines across the base curve from the Offset curve to the
    ''' EndingOffset curve instead of parallel polylines.
    ''' </summary>
    Public Property DrawPerpendicular As Boolean
    Public Property EndingOffset As Double
    ''' <summary>
    ''' Result of DetermineOffsets for Offset; it may also be assigned to tempPosCurve or
    ''' tempNegCurve, and is disposed in PlaceStriping's Finally block.
    ''' </summary>
    Dim mainOffsetCurve As Curve = Nothing
    ''' <summary>
    ''' Second candidate line built in DetermineInsideAndOutsideCurves; whichever of these two lies
    ''' nearer the base curve becomes the inside curve.
    ''' </summary>
    Dim tempPosCurve As Curve = Nothing
    Dim tempNegCurve As Curve = Nothing
    ''' <summary>
    ''' The value should be 0 for inside, 1 for center, 2 for outside
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Justification As Integer
    ''' <summary>
    ''' Inside keeps the main offset line and adds the second line farther out on the chosen side,
    ''' Outside adds it back toward the base curve, and Center puts half the spacing on each side of
    ''' the main offset line.
    ''' </summary>
    Enum PMJustification
        Inside = 0
        Center = 1
        Outside = 2
    End Enum
    ''' <summary>
    ''' Holds "+" or "-" after DetermineOffsets runs with a nonzero offset and stays empty
    ''' otherwise; an empty value sends Inside and Outside justification down their Else branches.
    ''' </summary>
    Dim side As String = String.Empty


    Public Sub New()

    End Sub
    ''' <summary>
    ''' The curve and offset are stored in members inherited from Draw; every drawing step measures
    ''' along CurveEntity.
    ''' </summary>
    Public Sub New(cur As Curve, poffset As Double)
        CurveEntity = cur
        Offset = poffset
    End Sub

    Public Property InsideSolid As Boolean
    Public Property InsideStartSkip As Boolean
    ''' <summary>
    ''' First stripe length; a two-part pattern sets only Stripe1 and Skip, so Stripe2 keeps
    ''' whatever value it already had (0 on a new instance).
    ''' </summary>
    Public Property InsideStripe1 As Integer
    Public Property InsideStripe2 As Integer
    ''' <summary>
    ''' Gap length; Stripe1 + Stripe2 + Skip is one pattern period in CalcFormula, and a zero sum
    ''' leaves the line unsnapped.
    ''' </summary>
    Public Property InsideSkip As Integer
    Public Property OutsideSolid As Boolean
    Public Property OutsideStartSkip As Boolean
    Public Property OutsideStripe1 As Integer
    Public Property OutsideStripe2 As Integer
    Public Property OutsideSkip As Integer

    ''' <summary>
    ''' Takes "solid" from the pay item's description but the stripe pattern and the skip flag from
    ''' its layer name. For example, a layer containing "(10-30)" gives Stripe1 10 and Skip 30,
    ''' "(4-6-20)" gives 4, 6 and 20, and "(10)" marks the side solid.
    ''' </summary>
    Private Sub ParseStriping(pi As PayItemDataBase.Payitem, isInside As Boolean)

        Dim description As String = pi.Attributes.Description
        Dim layer As String = pi.Attributes.Layer
        ' Exits only for a null or empty layer, because both tests must be true; a whitespace-only
        ' layer goes on to be parsed.
        If String.IsNullOrEmpty(layer) = True And String.IsNullOrWhiteSpace(layer) = True Then
            Exit Sub
        End If

        If description.ToLower.Contains("solid") = True Then
            If isInside = True Then
                InsideSolid = True
            Else
                OutsideSolid = True
            End If
            ' A solid side skips the pattern parse, and CalcFormula then leaves that side's end
            ' point unchanged.
            Exit Sub
        End If

        ' Sets the start-skip flag but does not return, so lengths in parentheses are still parsed
        ' below.
        If layer.ToLower.Contains("skip") = True Then
            If isInside = True Then
                InsideStartSkip = True
            Else
                OutsideStartSkip = True
            End If
        End If

        ' Matches the first parenthesised group; mtch.Value includes the parentheses, so they are
        ' stripped before splitting on "-".
        Dim pattern As String = "\(([^)]+)\)"
        Dim rg As New System.Text.RegularExpressions.Regex(pattern)
        Dim mtch As System.Text.RegularExpressions.Match = rg.Match(layer)
        If mtch.Success = True Then
            Dim lengths() As String = mtch.Value.Replace("(", "").Replace(")", "").Split("-"c)
            If lengths.Length = 3 Then
                If isInside = True Then
                    ' A part that is not an integer makes TryParse write 0 into the property,
                    ' which shortens the period.
                    Integer.TryParse(lengths(0), InsideStripe1)
                    Integer.TryParse(lengths(1), InsideStripe2)
                    Integer.TryParse(lengths(2), InsideSkip)
                Else
                    Integer.TryParse(lengths(0), OutsideStripe1)
                    Integer.TryParse(lengths(1), OutsideStripe2)
                    Integer.TryParse(lengths(2), OutsideSkip)
                End If
            ElseIf lengths.Length = 2 Then
                If isInside = True Then
                    Integer.TryParse(lengths(0), InsideStripe1)
                    Integer.TryParse(lengths(1), InsideSkip)
                Else
                    Integer.TryParse(lengths(0), OutsideStripe1)
                    Integer.TryParse(lengths(1), OutsideSkip)
                End If
            Else
                If isInside = True Then
                    InsideSolid = True
                Else
                    OutsideSolid = True
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reads both "solid" and the pattern from the one string. Unlike the pay-item overload it
    ''' never sets the start-skip flags, and a match with other than two or three parts leaves the
    ''' side as it was.
    ''' </summary>
    Private Sub ParseStriping(description As String, isInside As Boolean)
        If String.IsNullOrEmpty(description) = True And String.IsNullOrWhiteSpace(description) = True Then
            Exit Sub
        End If

        If description.ToLower.Contains("solid") = True Then
            If isInside = True Then
                InsideSolid = True
            Else
                OutsideSolid = True
            End If
            Exit Sub
        End If

        Dim pattern As String = "\(([^)]+)\)"
        Dim rg As New System.Text.RegularExpressions.Regex(pattern)
        Dim mtch As System.Text.RegularExpressions.Match = rg.Match(description)
        If mtch.Success = True Then
            Dim lengths() As String = mtch.Value.Replace("(", "").Replace(")", "").Split("-"c)
            If lengths.Length = 3 Then
                If isInside = True Then
                    Integer.TryParse(lengths(0), InsideStripe1)
                    Integer.TryParse(lengths(1), InsideStripe2)
                    Integer.TryParse(lengths(2), InsideSkip)
                Else
                    Integer.TryParse(lengths(0), OutsideStripe1)
                    Integer.TryParse(lengths(1), OutsideStripe2)
                    Integer.TryParse(lengths(2), OutsideSkip)
                End If
            ElseIf lengths.Length = 2 Then
                If isInside = True Then
                    Integer.TryParse(lengths(0), InsideStripe1)
                    Integer.TryParse(lengths(1), InsideSkip)
                Else
                    Integer.TryParse(lengths(0), OutsideStripe1)
                    Integer.TryParse(lengths(1), OutsideSkip)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' All work happens under one document lock and one transaction. Any exception is rethrown
    ''' before tr.Commit, so the transaction is disposed uncommitted and nothing it added stays in
    ''' the drawing.
    ''' </summary>
    Public Sub PlaceStriping()
        Dim Doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = Doc.Database
        Dim ed As Editor = Doc.Editor
        Dim objIdCol As New ObjectIdCollection

        Using DocumentLock As DocumentLock = Doc.LockDocument
            Using tr As Transaction = db.TransactionManager.StartTransaction

                Try
                    If CurveEntity Is Nothing = False Then
                        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
                        Dim civilBlockTableRecord As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                        ' Must run first because both branches below read ActualStartingPoint and
                        ' ActualEndingPoint after the buffers are applied.
                        GetAcutalStartAndEndPoints()

                        If DrawPerpendicular = True Then
                            Dim startPoint As Point3d
                            ' With an outside marking, two cross lines straddle the start point;
                            ' for a start at distance 100 and a spacing of 8 they sit at 96 and
                            ' 104. The ending point is not used in this branch.
                            If OutsidePavementMarking IsNot Nothing Then
                                startPoint = CurveEntity.GetPointAtDist(CurveEntity.GetDistAtPoint(ActualStartingPoint) - (DistanceBetweenStripes / 2))
                                Dim endPoint As Point3d = CurveEntity.GetPointAtDist(CurveEntity.GetDistAtPoint(ActualStartingPoint) + (DistanceBetweenStripes / 2))
                                CreateLine(tr, Doc, startPoint, civilBlockTableRecord, objIdCol)

                                CreateLine(tr, Doc, endPoint, civilBlockTableRecord, objIdCol)
                            Else
                                startPoint = ActualStartingPoint
                                CreateLine(tr, Doc, startPoint, civilBlockTableRecord, objIdCol)
                            End If
                        Else
                            ' Fills _insideOffsetCurve and _outsideOffsetCurve, the fields behind
                            ' the InsideOffsetCurve and OutsideOffsetCurve auto-properties, so the
                            ' property reads below see the same curves.
                            DetermineInsideAndOutsideCurves(Doc)

                            If _insideOffsetCurve IsNot Nothing Then
                                ' Parsing comes before CreatePline because CalcFormula, called
                                ' from CreatePline, reads the pattern properties this sets.
                                ParseStriping(_insidePavementMarking.PavementPayItem, True)
                                Dim civilPara As Polyline = CreatePline(InsideOffsetCurve, True)

                                If InsidePavementMarking IsNot Nothing Then
                                    ' Runs before XData is assigned below, because AutoCAD refuses
                                    ' xdata whose application name is not registered in the
                                    ' drawing.
                                    If InsidePavementMarking.PavementPayItem.ResultBuffer() IsNot Nothing Then
                                        Dim xDataHelper As New XData
                                        xDataHelper.AddRegAppTableRecord(tr, Doc)
                                    End If

                                    ' The pay item's layer is applied only if it already exists in
                                    ' the drawing; otherwise the polyline keeps its default layer.
                                    If _insidePavementMarking.PavementPayItem.Attributes.Layer <> vbNullString Then
                                        Dim LTOnCivil3D As LayerTable = tr.GetObject(Doc.Database.LayerTableId, OpenMode.ForRead)
                                        If LTOnCivil3D.Has(_insidePavementMarking.PavementPayItem.Attributes.Layer) = True Then
                                            civilPara.Layer = _insidePavementMarking.PavementPayItem.Attributes.Layer
                                        End If
                                    End If
                                    If _insidePavementMarking.PavementPayItem.ResultBuffer IsNot Nothing Then
                                        civilPara.XData = _insidePavementMarking.PavementPayItem.ResultBuffer
                                    End If
                                    ' Color index 256 is the ByLayer color, so color, lineweight
                                    ' and linetype all follow the layer set above.
                                    civilPara.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256) ' bylayer
                                    civilPara.LineWeight = LineWeight.ByLayer
                                    civilPara.Linetype = "ByLayer"
                                    ' Plinegen makes the linetype pattern run continuously through
                                    ' vertices instead of restarting at each segment.
                                    civilPara.Plinegen = True 'set on for dashed lines
                                    civilBlockTableRecord.AppendEntity(civilPara)
                                    tr.AddNewlyCreatedDBObject(civilPara, True)
                                Else
                                    Throw New Exception("Could not create inside stripe.")
                                End If
                            End If

                            If _outsideOffsetCurve IsNot Nothing Then
                                ParseStriping(_outsidePavementMarking.PavementPayItem, False)

                                ' Same steps as the inside line, but with the outside pay item and
                                ' the outside pattern properties.
                                Dim civilPara As Polyline = CreatePline(OutsideOffsetCurve, False)

                                If OutsidePavementMarking IsNot Nothing Then
                                    If OutsidePavementMarking.PavementPayItem.ResultBuffer() IsNot Nothing Then
                                        Dim xDataHelper As New XData
                                        xDataHelper.AddRegAppTableRecord(tr, Doc)
                                    End If

                                    If _outsidePavementMarking.PavementPayItem.Attributes.Layer <> vbNullString Then
                                        Dim LTOnCivil3D As LayerTable = tr.GetObject(Doc.Database.LayerTableId, OpenMode.ForRead)
                                        If LTOnCivil3D.Has(_outsidePavementMarking.PavementPayItem.Attributes.Layer) = True Then
                                            civilPara.Layer = _outsidePavementMarking.PavementPayItem.Attributes.Layer
                                        End If
                                    End If
                                    If _outsidePavementMarking.PavementPayItem.ResultBuffer IsNot Nothing Then
                                        civilPara.XData = _outsidePavementMarking.PavementPayItem.ResultBuffer
                                    End If
                                    civilPara.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256) ' bylayer
                                    civilPara.LineWeight = LineWeight.ByLayer
                                    civilPara.Linetype = "ByLayer"
                                    civilPara.Plinegen = True 'set on for dashed lines
                                    civilBlockTableRecord.AppendEntity(civilPara)
                                    tr.AddNewlyCreatedDBObject(civilPara, True)
                                Else
                                    Throw New Exception("Could not create outside stripe.")
                                End If
                            End If
                        End If
                    End If

                Catch er As Exception
                    ' Rethrowing keeps the original stack trace and skips tr.Commit below.
                    Throw
                Finally
                    ' Runs on success and on failure; these curves are never added to the
                    ' database, so they must be disposed here.
                    If mainOffsetCurve IsNot Nothing Then
                        mainOffsetCurve.Dispose()
                    End If
                    If tempPosCurve IsNot Nothing Then
                        tempPosCurve.Dispose()
                    End If
                    If tempNegCurve IsNot Nothing Then
                        tempNegCurve.Dispose()
                    End If
                End Try

                ' Reached only when no exception escaped, so every appended entity is committed
                ' together.
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new end point and never a new start. A solid marking, or a pattern whose lengths
    ''' sum to zero, keeps the given end point. The distance is measured from the start of the kept
    ''' piece, so sPoint must already be the lower distance.
    ''' </summary>
    Private Function CalcFormula(p As Polyline, sPoint As Point3d, ePoint As Point3d, isInside As Boolean) As Point3d
        ' Splitting at both points leaves the piece between them; with three pieces it is the
        ' middle one, and with two pieces one point sits on an end of p, so the piece away from
        ' that end is kept.
        Dim points As New Point3dCollection
        points.Add(sPoint)
        points.Add(ePoint)
        Dim objs As DBObjectCollection = p.GetSplitCurves(points)
        If objs.Count = 3 Then ' closest points are same
            p = objs(1)
        ElseIf objs.Count = 2 Then
            If p.StartPoint = sPoint Or p.StartPoint = ePoint Then
                p = objs(0)
            ElseIf p.EndPoint = sPoint Or p.EndPoint = ePoint Then
                p = objs(1)
            Else
                p = objs(0)
            End If
        Else
            p = objs(0)
        End If
        ' Length of the kept piece from sPoint to ePoint, which the pattern is fitted to.
        Dim dist As Double = p.GetDistAtPoint(ePoint)
        Dim totalLen As Double = 0
        If isInside = True Then
            If InsideSolid = False AndAlso InsideStripe1 + InsideStripe2 + InsideSkip > 0 Then
                ' Rounds down to whole periods, then ends on a stripe. With Stripe1 10, Stripe2 0
                ' and Skip 30 (period 40), a length of 95 gives 80, and the remainder 15 >= 10
                ' moves the end to 90. A length of 85 gives remainder 5, so the end drops back to
                ' 50, the end of the previous stripe.
                totalLen = Math.Floor(dist / (InsideStripe1 + InsideStripe2 + InsideSkip)) * (InsideStripe1 + InsideStripe2 + InsideSkip)
                ' With start-skip set, the end stays on a whole-period boundary (80 for a length
                ' of 95).
                If InsideStartSkip = False Then
                    Dim num As Double = dist - totalLen
                    If num >= InsideStripe1 + InsideStripe2 Then
                        totalLen += InsideStripe1 + InsideStripe2
                    Else
                        totalLen -= InsideSkip
                        ' For a run shorter than the first stripe, for example a length of 5, the
                        ' subtraction gives -30, so the original end is kept.
                        If totalLen < 0 Then totalLen = dist
                    End If
                End If
                ' Distance is measured along the kept piece, which starts at sPoint, so the new
                ' end stays between the two input points.
                ePoint = p.GetPointAtDist(totalLen)
            End If
        Else
            If OutsideSolid = False AndAlso OutsideStripe1 + OutsideStripe2 + OutsideSkip > 0 Then
                totalLen = Math.Floor(dist / (OutsideStripe1 + OutsideStripe2 + OutsideSkip)) * (OutsideStripe1 + OutsideStripe2 + OutsideSkip)
                If OutsideStartSkip = False Then
                    Dim num As Double = dist - totalLen
                    If num >= OutsideStripe1 + OutsideStripe2 Then
                        totalLen += OutsideStripe1 + OutsideStripe2
                    Else
                        totalLen -= OutsideSkip
                        If totalLen < 0 Then totalLen = dist
                    End If
                End If
                ePoint = p.GetPointAtDist(totalLen)
            End If
        End If
        ' Every split piece, including the kept one, is disposed here; only the computed point, a
        ' value type, is returned, and the caller's polyline is left as it was.
        For Each obj As DBObject In objs
            obj.Dispose()
        Next
        Return ePoint
    End Function
    ''' <summary>
    ''' Returns a new polyline that is not yet in the database; the caller appends it. It rebuilds c
    ''' as one chained polyline, trims it to the projected start and end points, and snaps the end
    ''' to the stripe pattern.
    ''' </summary>
    Private Function CreatePline(c As Curve, isInside As Boolean) As Polyline
        Dim coll As New DBObjectCollection
        Try
            ' Curves that cannot be exploded, such as a single line, are used whole, so the chain
            ' below starts from c itself.
            c.Explode(coll)
        Catch
            coll.Add(c)
        End Try
        Dim firstLine As Curve = coll(0)
        ' Vertices are projected onto the world XY plane, so the polyline lies flat at elevation 0
        ' with a Z-axis normal.
        Dim plane As New Plane(New Point3d(0, 0, 0), Vector3d.ZAxis)
        Dim pline As New Polyline
        ' The first vertex carries the first segment's bulge; each later vertex gets bulge 0 until
        ' the next segment attached to it sets its real value.
        pline.AddVertexAt(pline.NumberOfVertices, firstLine.StartPoint.Convert2d(plane), TalvoVio.Pline.BulgeFromCurve(firstLine, False), 0, 0)
        pline.AddVertexAt(pline.NumberOfVertices, firstLine.EndPoint.Convert2d(plane), 0, 0, 0)
        coll.Remove(firstLine)
        ' Starting one above the current count lets the loop run at least once; it stops when no
        ' segment attaches in a pass or none remain.
        Dim origCount As Integer = coll.Count + 1
        Dim curPoint As Point3d = firstLine.EndPoint
        ' The caller's curve is not disposed when it was used directly because Explode failed.
        If firstLine IsNot c Then firstLine.Dispose()
        While coll.Count > 0 And coll.Count < origCount
            origCount = coll.Count
            For Each seg As Curve In coll
                ' Each pass attaches at most one segment touching the current end, walking it
                ' forwards or backwards; segments not connected to the chain are dropped and
                ' disposed below.
                If seg.StartPoint = curPoint Or seg.EndPoint = curPoint Then
                    ' The flag is true when the segment is walked from its end point, and the
                    ' bulge is stored on the vertex the segment starts from.
                    Dim bulge As Double = TalvoVio.Pline.BulgeFromCurve(seg, seg.EndPoint = curPoint)
                    pline.SetBulgeAt(pline.NumberOfVertices - 1, bulge)
                    If seg.StartPoint = curPoint Then
                        curPoint = seg.EndPoint
                    Else
                        curPoint = seg.StartPoint
                    End If
                    pline.AddVertexAt(pline.NumberOfVertices, curPoint.Convert2d(plane), 0, 0, 0)
                    coll.Remove(seg)
                    seg.Dispose()
                    Exit For
                End If
            Next
        End While
        For Each rest As DBObject In coll
            rest.Dispose()
        Next

        'extend or cut to start and end points
        Dim sPoint As Point3d
        Dim ePoint As Point3d
        ' Both requested points are projected onto the polyline. If the start projects farther
        ' along than the end, for example 120 against 30, they are swapped so sPoint is the lower
        ' distance, as CalcFormula requires.
        If pline.GetDistAtPoint(pline.GetClosestPointTo(Me.ActualStartingPoint, False)) > pline.GetDistAtPoint(pline.GetClosestPointTo(Me.ActualEndingPoint, False)) Then
            ' the start point is greater then end, the line is made opposit of what the user expects.
            sPoint = pline.GetClosestPointTo(Me.ActualEndingPoint, False)
            ePoint = pline.GetClosestPointTo(Me.ActualStartingPoint, False)
        Else
            sPoint = pline.GetClosestPointTo(Me.ActualStartingPoint, False)
            ePoint = pline.GetClosestPointTo(Me.ActualEndingPoint, False)
        End If

        ' Only the end point is moved to fit the pattern; the start stays where it projected.
        ePoint = CalcFormula(pline, sPoint, ePoint, isInside)


        Dim pts As New Point3dCollection
        pts.Add(sPoint)
        pts.Add(ePoint)
        Dim origPline As Polyline = pline
        ' Same piece-selection rule as in CalcFormula, now with the adjusted end point.
        Dim objs As DBObjectCollection = pline.GetSplitCurves(pts)
        If objs.Count = 3 Then ' closest points are same
            pline = objs(1)
        ElseIf objs.Count = 2 Then
            If pline.StartPoint = sPoint Or pline.StartPoint = ePoint Then
                pline = objs(0)
            ElseIf pline.EndPoint = sPoint Or pline.EndPoint = ePoint Then
                pline = objs(1)
            Else
                pline = objs(0)
            End If
        Else
            pline = objs(0)
        End If

        For Each obj As DBObject In objs
            If obj IsNot pline Then obj.Dispose()
        Next
        ' The unsplit polyline is disposed only when a split piece replaced it, so the returned
        ' object is never disposed.
        If origPline IsNot pline Then origPline.Dispose()

        Return pline
    End Function
    ''' <summary>
    ''' Draws one cross line through the point on the base curve nearest startPoint, from the Offset
    ''' curve to the EndingOffset curve, and adds its ObjectId to objIdCol.
    ''' </summary>
    Private Sub CreateLine(tr As Transaction, Doc As Document, startPoint As Point3d, civilBlockTableRecord As BlockTableRecord, ByRef objIdCol As ObjectIdCollection)
        ' Offset and EndingOffset are passed ByRef, and VB copies a property argument back after
        ' the call, so choosing the negative side negates that property on this instance.
        Dim insideliOffset As Curve = DetermineOffsets(Offset, Doc)
        Dim outsideliOffset As Curve = DetermineOffsets(EndingOffset, Doc)
        ' Extending the offset curves lets points beyond their ends still get a perpendicular
        ' foot.
        Dim sPoint As Point3d = insideliOffset.GetClosestPointTo(startPoint, True)
        Dim ePoint As Point3d = outsideliOffset.GetClosestPointTo(startPoint, True)
        insideliOffset.Dispose()
        outsideliOffset.Dispose()
        Dim liAcCmLine As New Line(sPoint, ePoint)

        ' The cross line always takes the inside marking's layer and xdata, so an inside marking
        ' must be set in perpendicular mode.
        If _insidePavementMarking.PavementPayItem.Attributes.Layer <> vbNullString Then
            Dim LTOnCivil3D As LayerTable = tr.GetObject(Doc.Database.LayerTableId, OpenMode.ForRead)
            If LTOnCivil3D.Has(_insidePavementMarking.PavementPayItem.Attributes.Layer) = True Then
                liAcCmLine.Layer = _insidePavementMarking.PavementPayItem.Attributes.Layer
            End If
        End If

        If _insidePavementMarking.PavementPayItem.ResultBuffer IsNot Nothing Then
            liAcCmLine.XData = _insidePavementMarking.PavementPayItem.ResultBuffer
        End If

        liAcCmLine.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256) ' bylayer
        liAcCmLine.LineWeight = LineWeight.ByLayer
        liAcCmLine.Linetype = "ByLayer"

        objIdCol.Add(civilBlockTableRecord.AppendEntity(liAcCmLine))
        tr.AddNewlyCreatedDBObject(liAcCmLine, True)
    End Sub

    ''' <summary>
    ''' For a nonzero offset, builds the offset curve on both sides and returns the one whose point
    ''' at the cursor's along-curve distance is closer to the monitor's LastCursorPoint. It records
    ''' "+" or "-" in `side` and negates the ByRef offset when the negative side wins.
    ''' </summary>
    Private Function DetermineOffsets(ByRef offset As Double, doc As Document) As Curve
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        If CurveEntity IsNot Nothing Then
            If offset <> 0 Then
                Dim monitor As New PointMonitorEventHandlers

                Dim origDist As Double = 0

                Try
                    monitor.CurveEntity = CurveEntity
                    ' If reading the cursor position fails, the message is written and origDist
                    ' stays 0, so both sides are compared at their start points.
                    origDist = CurveEntity.GetDistAtPoint(monitor.GetOffset)
                Catch ex As Exception
                    ed.WriteMessage(vbCrLf & "Error " & ex.Message)
                End Try

                Dim offsetCurvesPos As DBObjectCollection = CurveEntity.GetOffsetCurves(offset)
                Dim offsetCurvesNeg As DBObjectCollection = CurveEntity.GetOffsetCurves(-offset)

                ' Returns Nothing when an offset breaks into several pieces, since the side test
                ' below uses only the first piece.
                If offsetCurvesPos.Count > 1 Or offsetCurvesNeg.Count > 1 Then ' if the count is greater then 1, maybe we want to add the other dimensions behind us?
                    ed.WriteMessage(vbCrLf & "More than one positive or negitive offset curve found.")
                    Return Nothing
                End If

                Dim posOffset As Curve = TryCast(offsetCurvesPos(0), Curve)
                Dim negOffset As Curve = TryCast(offsetCurvesNeg(0), Curve)

                Dim posDistance As Double = 0
                Dim negDistance As Double = 0
                If posOffset IsNot Nothing Then
                    Dim pointOnPosCurve As Point3d = New Point3d
                    ' Offset curves can be shorter than the base curve, so the distance is
                    ' clamped; with origDist 150 and a 140-long offset curve, the curve's end
                    ' point is used.
                    If origDist > posOffset.GetDistAtPoint(posOffset.EndPoint) Then
                        pointOnPosCurve = posOffset.GetPointAtDist(posOffset.GetDistAtPoint(posOffset.EndPoint))
                    Else
                        pointOnPosCurve = posOffset.GetPointAtDist(origDist)
                    End If
                    posDistance = pointOnPosCurve.DistanceTo(monitor.LastCursorPoint)
                End If

                If negOffset IsNot Nothing Then
                    Dim pointOnNegCurve As Point3d = New Point3d
                    If origDist > negOffset.GetDistAtPoint(negOffset.EndPoint) Then
                        pointOnNegCurve = negOffset.GetPointAtDist(negOffset.GetDistAtPoint(negOffset.EndPoint))
                    Else
                        pointOnNegCurve = negOffset.GetPointAtDist(origDist)
                    End If
                    negDistance = pointOnNegCurve.DistanceTo(monitor.LastCursorPoint)
                End If

                ' A tie goes to the negative side.
                If posDistance < negDistance Then
                    offset = offset
                    side = "+"
                    If negOffset IsNot Nothing Then negOffset.Dispose()
                    Return posOffset
                Else
                    offset = -offset
                    side = "-"
                    If posOffset IsNot Nothing Then posOffset.Dispose()
                    Return negOffset
                End If
            Else
                ' A zero offset has no side to choose, so `side` is left unchanged.
                Dim offsetCurves As DBObjectCollection = CurveEntity.GetOffsetCurves(offset)
                If offsetCurves.Count > 1 Then ' if the count is greater then 1, maybe we want to add the other dimensions behind us?
                    ed.WriteMessage(vbCrLf & "More than one offset curve found.")
                    Return Nothing
                End If
                Dim offsetCurve As Curve = TryCast(offsetCurves(0), Curve)

                Return offsetCurve
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Moves both points inward by their buffers. With the start at 20, the end at 200 and buffers
    ''' of 5 and 10, they become 25 and 190; when the start lies past the end, at 200 and 20, they
    ''' become 195 and 30.
    ''' </summary>
    Private Sub GetAcutalStartAndEndPoints()
        ' Direction is read once, before the start point moves, so both adjustments use the
        ' original order.
        Dim direction As String = GetDirection()

        'check to see if the starting point buffer distance width was entered, if it was then we need to add it to the starting point
        If StartingPointBufferDistance > 0 Then
            Dim dist As Double = CurveEntity.GetDistAtPoint(ActualStartingPoint)
            If direction = "-" Then
                dist -= StartingPointBufferDistance
            Else
                dist += StartingPointBufferDistance
            End If
            ActualStartingPoint = CurveEntity.GetPointAtDist(dist)
        End If

        'check to see if the ending point buffer distance width was entered, if it was then we need to subract it from the ending point
        If EndingPointBufferDistance > 0 Then
            Dim dist As Double = CurveEntity.GetDistAtPoint(ActualEndingPoint)
            If direction = "-" Then
                dist += EndingPointBufferDistance
            Else
                dist -= EndingPointBufferDistance
            End If
            ActualEndingPoint = CurveEntity.GetPointAtDist(dist)
        End If
    End Sub

    ''' <summary>
    ''' Returns "+" when the start lies before the end along CurveEntity; equal distances give "-".
    ''' </summary>
    Private Function GetDirection() As String
        Dim direction As String = String.Empty
        If CurveEntity.GetDistAtPoint(ActualStartingPoint) < CurveEntity.GetDistAtPoint(ActualEndingPoint) Then
            direction = "+"
        Else
            direction = "-"
        End If
        Return direction
    End Function


    Private Sub DetermineInsideAndOutsideCurves(doc As Document)
        ' One is always set to inside even though we may only be considering the left curve
        Me.mainOffsetCurve = DetermineOffsets(Offset, doc)
        Dim _distanceBetweenStripes As Double = DistanceBetweenStripes
        Dim _justification As PMJustification = Justification

        'For now we are going to assume that we are having two outputs drawn. We will add a boolean, so we can tell
        'what side of the curve we are drawing from and know if it is inside or outside as the drawing come out.
        If _insidePavementMarking IsNot Nothing And _outsidePavementMarking IsNot Nothing Then
            Select Case _justification
                Case PMJustification.Inside
                    'We have not validated if the line comes back as inside or outside as the direction of this curve has been established.
                    If side = "+" Then
                        ' Only the first piece of each offset result is used.
                        Me.tempPosCurve = TryCast(mainOffsetCurve.GetOffsetCurves(_distanceBetweenStripes)(0), Curve)
                        Me.tempNegCurve = mainOffsetCurve
                    Else
                        Me.tempPosCurve = TryCast(mainOffsetCurve.GetOffsetCurves(-_distanceBetweenStripes)(0), Curve)
                        Me.tempNegCurve = mainOffsetCurve
                    End If

                Case PMJustification.Center
                    Me.tempPosCurve = TryCast(mainOffsetCurve.GetOffsetCurves((_distanceBetweenStripes / 2))(0), Curve)
                    Me.tempNegCurve = TryCast(mainOffsetCurve.GetOffsetCurves(-(_distanceBetweenStripes / 2))(0), Curve)

                Case PMJustification.Outside
                    If side = "-" Then
                        Me.tempPosCurve = mainOffsetCurve
                        Me.tempNegCurve = TryCast(mainOffsetCurve.GetOffsetCurves(_distanceBetweenStripes)(0), Curve)
                    Else
                        Me.tempPosCurve = mainOffsetCurve
                        Me.tempNegCurve = TryCast(mainOffsetCurve.GetOffsetCurves(-_distanceBetweenStripes)(0), Curve)
                    End If

            End Select
            Dim posDistance As Double = 0
            Dim negDistance As Double = 0
            ' The second line's start is compared with the main line's start by their distance to
            ' the base curve, and the nearer one becomes inside. With Inside justification, an
            ' offset of 12 and a spacing of 4, the main line at 12 is inside and the new line at
            ' 16 is outside.
            Dim pointOnPosCurve As Point3d = CurveEntity.GetClosestPointTo(Me.tempPosCurve.StartPoint, False)
            Dim pointOnNegCurve As Point3d = CurveEntity.GetClosestPointTo(Me.tempNegCurve.StartPoint, False)
            If tempPosCurve IsNot Nothing Then
                posDistance = pointOnPosCurve.DistanceTo(tempPosCurve.StartPoint)
            End If

            If tempNegCurve IsNot Nothing Then
                negDistance = pointOnNegCurve.DistanceTo(tempNegCurve.StartPoint)
            End If

            If posDistance < negDistance Then
                _insideOffsetCurve = tempPosCurve
                _outsideOffsetCurve = tempNegCurve
            Else
                _insideOffsetCurve = tempNegCurve
                _outsideOffsetCurve = tempPosCurve
            End If

        ElseIf _insidePavementMarking IsNot Nothing Then
            ' If we are only drawing one the we will assume that it is inside!
            _insideOffsetCurve = mainOffsetCurve
            _outsideOffsetCurve = Nothing
        Else
            ' Thrown whenever the inside marking is missing, even if an outside marking is set.
            Throw New System.Exception("No pavement marking selected!")
        End If
    End Sub
End Class
