' Draws a row of separator stripes (slash lines) between two boundary curves in the active AutoCAD
' drawing, then groups them. DrawSeparatorStripes projects the begin, end and reference points
' onto Side1 and builds the first stripe at the reference point with CreateSlashLine. It then
' walks outward from that stripe twice, once with the spacing as given and once with it negated.
' Each walk adds stripes until one would start outside the begin–end span, measured by arc length
' along Side1. Each stripe runs from Side1 to where an offset or rotated line meets Side2, and
' gets the XData, the pay-item layer and ByLayer styling before it is appended to model space. All
' properties must be set before the call, and the difAngle field carries the rotation that
' CreateSlashLine computes into the Variable stepping loop.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.ApplicationServices

Public Class DrawPavementMarkingSeparation
    ''' <summary>
    ''' Chooses how each following stripe is made. Fixed offsets the previous stripe sideways, so
    ''' every stripe keeps the first one's absolute orientation and the spacing is measured across
    ''' the stripes. Variable moves the start point along Side1 by arc length and rotates again at
    ''' each point, so the stripe keeps its angle to the local direction of Side1.
    ''' </summary>
    Public Enum Type
        Fixed
        Variable
    End Enum

    Private _pavementMarking As PavementMarking
    Private _side1 As Curve
    Private _side2 As Curve
    Private _beginPoint As Point3d
    Private _referencePoint As Point3d
    Private _endPoint As Point3d
    Private _slashType As Type
    ''' <summary>
    ''' Stripe angle in radians. It is compared directly with Line.Angle, which is measured
    ''' counterclockwise from the X axis in the XY plane.
    ''' </summary>
    Private _slashAngle As Double
    ''' <summary>
    ''' Spacing between stripes. In Fixed mode it is the offset distance; in Variable mode it is the
    ''' arc-length step along Side1. A local copy of it is negated for the second pass.
    ''' </summary>
    Private _distanceBetweenPavementMarkings As Double
    ''' <summary>
    ''' Minimum length a stripe must reach to be drawn. Stripes after the first that are shorter are
    ''' left out, but stepping goes on past them.
    ''' </summary>
    Private _tolerance As Double
    Private _side1SelectionSet As SelectionSet
    Private _side2SelectionSet As SelectionSet
    ''' <summary>
    ''' This same ResultBuffer is attached to every stripe that is drawn.
    ''' </summary>
    Private _xData As ResultBuffer
    ''' <summary>
    ''' Rotation from the local direction of Side1 to SlashAngle. Each pass writes it through
    ''' CalculateDifAngle and then again through CreateSlashLine, and the Variable branch reads the
    ''' value CreateSlashLine left.
    ''' </summary>
    Private difAngle As Double = 0

    ''' <summary>
    ''' Set when the first stripe of a pass finds no crossing with Side2. It is cleared only once,
    ''' at the start of DrawSeparatorStripes, so after pass 0 sets it the warning prints again after
    ''' pass 1.
    ''' </summary>
    Public Property CouldNotIntersect As Boolean

    Public Property PavementMarking As PavementMarking
        Get
            Return _pavementMarking
        End Get
        Set(value As PavementMarking)
            _pavementMarking = value
        End Set
    End Property

    ''' <summary>
    ''' Curve the stripes start on. Arc lengths along it bound the drawable span and drive the
    ''' Variable stepping.
    ''' </summary>
    Public Property Side1 As Curve
        Get
            Return _side1
        End Get
        Set(value As Curve)
            _side1 = value
        End Set
    End Property

    ''' <summary>
    ''' Curve the stripes end on. Each stripe ends where its extended line first meets this curve.
    ''' </summary>
    Public Property Side2 As Curve
        Get
            Return _side2
        End Get
        Set(value As Curve)
            _side2 = value
        End Set
    End Property

    ''' <summary>
    ''' Projected onto Side1 to give one end of the span. Its arc length compared with EndPoint's
    ''' decides whether the run is "+" or "-".
    ''' </summary>
    Public Property BeginPoint As Point3d
        Get
            Return _beginPoint
        End Get
        Set(value As Point3d)
            _beginPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Projected onto Side1 to place the first stripe; both passes start from this point.
    ''' </summary>
    Public Property ReferencePoint As Point3d
        Get
            Return _referencePoint
        End Get
        Set(value As Point3d)
            _referencePoint = value
        End Set
    End Property

    Public Property EndPoint As Point3d
        Get
            Return _endPoint
        End Get
        Set(value As Point3d)
            _endPoint = value
        End Set
    End Property

    Public Property SlashType As Type
        Get
            Return _slashType
        End Get
        Set(value As Type)
            _slashType = value
        End Set
    End Property

    Public Property SlashAngle As Double
        Get
            Return _slashAngle
        End Get
        Set(value As Double)
            _slashAngle = value
        End Set
    End Property

    Public Property DistanceBetweenPavementMarkings As Double
        Get
            Return _distanceBetweenPavementMarkings
        End Get
        Set(value As Double)
            _distanceBetweenPavementMarkings = value
        End Set
    End Property

    Public Property Tolerance As Double
        Get
            Return _tolerance
        End Get
        Set(value As Double)
            _tolerance = value
        End Set
    End Property

    Public Property Side1SelectionSet As SelectionSet
        Get
            Return _side1SelectionSet
        End Get
        Set(value As SelectionSet)
            _side1SelectionSet = value
        End Set
    End Property

    Public Property Side2SelectionSet As SelectionSet
        Get
            Return _side2SelectionSet
        End Get
        Set(value As SelectionSet)
            _side2SelectionSet = value
        End Set
    End Property

    Public Property XData As ResultBuffer
        Get
            Return _xData
        End Get
        Set(value As ResultBuffer)
            _xData = value
        End Set
    End Property

    ''' <summary>
    ''' Works under a document lock inside one transaction. If an exception reaches the inner
    ''' handler, Commit is skipped and every stripe and the group are rolled back together. The
    ''' outer handler swallows anything that escapes the lock or the transaction setup.
    ''' </summary>
    Public Sub DrawSeparatorStripes()
        ' Get the current document and database
        Dim civilDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim civilDb As Database = civilDoc.Database
        Dim civilEd As Editor = civilDoc.Editor

        Dim arrayObjectIds As ObjectIdCollection = New ObjectIdCollection

        Try
            ' Start a transaction 
            Using acLckDoc As DocumentLock = civilDoc.LockDocument()
                Using civilTran As Transaction = civilDb.TransactionManager.StartTransaction()
                    Dim validDirection As Boolean = False

                    Dim acBlkTbl As BlockTable
                    ' The block table is opened only to reach the model space record, which takes
                    ' the new stripes.
                    acBlkTbl = civilTran.GetObject(civilDb.BlockTableId, OpenMode.ForWrite)

                    Dim acBlkTblRec As BlockTableRecord
                    acBlkTblRec = civilTran.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                    ' This starting value is replaced by GetDirection before any use.
                    Dim direction As String = "+"     ' Hard code it equal to a "+".
                    ' Passing False keeps each projection on the curve itself. The arc lengths of
                    ' these two points bound where stripe starts may lie.
                    Dim side1BeginPoint As Point3d = Side1.GetClosestPointTo(BeginPoint, False)
                    Dim side1EndPoint As Point3d = Side1.GetClosestPointTo(EndPoint, False)
                    ' Local copy, so the second pass can negate it without changing the property.
                    Dim distanceBetweenMarkings As Double = DistanceBetweenPavementMarkings
                    Dim rPoint As New Point3d
                    Dim slashLine As Polyline2d = Nothing
                    Dim count As Integer = 1
                    Dim offsetEntities As DBObjectCollection = Nothing
                    Dim side2SlashPoint As New Point3d
                    Dim otherSide2SlashPoint As New Point3d

                    Dim pointCount As Point3dCollection = Nothing
                    Try
                        ' Reset before the passes so a flag left by an earlier call does not carry
                        ' into this run.
                        CouldNotIntersect = False
                        ''  Find out if the direction should be + or -.
                        direction = GetDirection(Side1, side1BeginPoint, side1EndPoint)

                        Dim newXData As XData
                        ' AutoCAD rejects XData whose application name is not registered.
                        ' AddRegAppTableRecord is therefore called in this transaction before any
                        ' stripe receives the ResultBuffer.
                        If Me.XData IsNot Nothing Then
                            newXData = New XData
                            newXData.AddRegAppTableRecord(civilTran, civilDoc)
                        End If

                        ' Reverse direction
                        For i As Integer = 0 To 1

                            ' Two passes from the reference point; pass 1 negates the spacing to
                            ' extend the other way. Example in Variable mode: spacing 3 and
                            ' reference at arc length 50 give starts at 53, 56, … in pass 0 and
                            ' 47, 44, … in pass 1.
                            validDirection = False
                            If i = 1 Then
                                ' Negated only on the second pass; with two passes it is never
                                ' flipped back.
                                distanceBetweenMarkings *= (-1)
                            End If

                            '' Go through all the line markings
                            rPoint = Side1.GetClosestPointTo(ReferencePoint, False)
                            ' CreateSlashLine on the next line overwrites this value with its own
                            ' chord angle. Its value is the one the Variable loop uses.
                            difAngle = CalculateDifAngle(rPoint)
                            ' Both passes rebuild the reference stripe, because the Fixed loop
                            ' uses it as the base to offset from.
                            slashLine = CreateSlashLine(rPoint, civilDoc)
                            If slashLine IsNot Nothing Then

                                ' Only pass 0 adds the reference stripe to the drawing, so it
                                ' appears once even though both passes build it.
                                If i = 0 Then
                                    '' If you successfully created the Line Slash object
                                    '' Then add the Xdata
                                    '' Then add the Layer Marking Pay Item associated with the Xdata
                                    '' Then add it to the current view.

                                    If _xData IsNot Nothing Then
                                        slashLine.XData = _xData
                                    End If

                                    ' VB treats a String compared with Nothing by <> like a
                                    ' comparison with "". An empty layer name therefore leaves the
                                    ' current layer, and so does a name missing from the layer
                                    ' table.
                                    If _pavementMarking.PavementPayItem.Attributes.Layer <> Nothing Then
                                        Dim tempLayerTable As LayerTable = CType(civilTran.GetObject(civilDoc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                                        If tempLayerTable.Has(_pavementMarking.PavementPayItem.Attributes.Layer) = True Then
                                            slashLine.Layer = _pavementMarking.PavementPayItem.Attributes.Layer
                                        End If
                                    End If

                                    ' Color index 256 means ByLayer. With the next two lines, the
                                    ' stripe takes its color, lineweight and linetype from its
                                    ' layer.
                                    slashLine.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                    slashLine.LineWeight = LineWeight.ByLayer
                                    slashLine.Linetype = "ByLayer"
                                    ' Every id collected here is handed to Group at the end.
                                    arrayObjectIds.Add(acBlkTblRec.AppendEntity(slashLine))
                                    civilTran.AddNewlyCreatedDBObject(slashLine, True)
                                End If

                            Else
                                ' With no reference stripe (no crossing with Side2, or an
                                ' exception in CreateSlashLine) the pass draws nothing more.
                                validDirection = True
                            End If


                            ' The loop ends only when validDirection is set, usually because the
                            ' next stripe starts outside the span. Stripes that are too short do
                            ' not end it.
                            While validDirection = False

                                If SlashType = Type.Fixed Then

                                    ' The empty collection is replaced at once. Offsetting a
                                    ' two-vertex straight polyline gives a parallel segment, so
                                    ' each Fixed stripe keeps the first stripe's orientation, with
                                    ' spacing measured square to the stripes.
                                    offsetEntities = New DBObjectCollection
                                    offsetEntities = slashLine.GetOffsetCurves(distanceBetweenMarkings)

                                    If slashLine IsNot Nothing Then
                                        slashLine.Dispose()
                                        slashLine = Nothing
                                    End If

                                    ' Anything other than exactly one offset curve ends the pass.
                                    ' A result that is not a Polyline2d becomes Nothing and ends
                                    ' it through the check below.
                                    If offsetEntities.Count = 1 Then
                                        slashLine = TryCast(offsetEntities(0), Polyline2d)
                                    Else
                                        validDirection = True
                                    End If

                                    If slashLine IsNot Nothing Then

                                        ' GetIntersectPoint extends the offset segment, so it can
                                        ' reach both sides even when shorter than the gap. The
                                        ' origin means no crossing here, so a real crossing
                                        ' exactly at the origin also ends the pass.
                                        side2SlashPoint = GetIntersectPoint(Side1, slashLine)
                                        otherSide2SlashPoint = GetIntersectPoint(Side2, slashLine)

                                        If side2SlashPoint <> New Point3d And otherSide2SlashPoint <> New Point3d Then
                                            If slashLine IsNot Nothing Then
                                                slashLine.Dispose()
                                            End If

                                            ' Snap both crossings onto their curves so the rebuilt
                                            ' stripe ends exactly on Side1 and Side2.
                                            side2SlashPoint = Side1.GetClosestPointTo(side2SlashPoint, False)
                                            otherSide2SlashPoint = Side2.GetClosestPointTo(otherSide2SlashPoint, False)
                                            pointCount = New Point3dCollection
                                            pointCount.Add(side2SlashPoint)
                                            pointCount.Add(otherSide2SlashPoint)

                                            ' The rebuilt stripe replaces the offset segment,
                                            ' whose ends were not on the sides; it also becomes
                                            ' the base for the next offset.
                                            slashLine = New Polyline2d(Poly2dType.SimplePoly, pointCount, 0, False, 0, 0, Nothing)

                                            Dim startingPointDistance As Double = 0

                                            Try
                                                ' GetDistAtPoint throws for a point it cannot place
                                                ' on Side1, and that ends the pass.
                                                startingPointDistance = Side1.GetDistAtPoint(side2SlashPoint)
                                            Catch
                                                Exit While
                                            End Try

                                            ' The start must lie between the projected begin and
                                            ' end points. In the "+" direction the begin point has
                                            ' the smaller arc length, so it is the lower bound.
                                            If direction = "+" Then
                                                '' If it is a + direction
                                                If startingPointDistance >= Side1.GetDistAtPoint(side1BeginPoint) And startingPointDistance <= Side1.GetDistAtPoint(side1EndPoint) Then
                                                    '' If your line points fall inside the original entity Extents (Width) then draw.
                                                    If slashLine.Length >= _tolerance Then
                                                        If _xData IsNot Nothing Then
                                                            slashLine.XData = _xData
                                                        End If
                                                        If _pavementMarking.PavementPayItem.Attributes.Layer <> Nothing Then
                                                            Dim tempLayerTable As LayerTable = CType(civilTran.GetObject(civilDoc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                                                            If tempLayerTable.Has(_pavementMarking.PavementPayItem.Attributes.Layer) = True Then
                                                                slashLine.Layer = _pavementMarking.PavementPayItem.Attributes.Layer
                                                            End If
                                                        End If
                                                        slashLine.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                                        slashLine.LineWeight = LineWeight.ByLayer
                                                        slashLine.Linetype = "ByLayer"
                                                        arrayObjectIds.Add(acBlkTblRec.AppendEntity(slashLine))
                                                        civilTran.AddNewlyCreatedDBObject(slashLine, True)
                                                    Else
                                                        ' A stripe that is too short is reported and not
                                                        ' added. Stepping continues from it, so later
                                                        ' stripes can still be drawn.
                                                        civilEd.WriteMessage(vbCrLf & "Line too short")
                                                    End If
                                                Else
                                                    ' Leaving the span ends this pass; the stripe built
                                                    ' for the test is disposed after the loop body.
                                                    validDirection = True
                                                End If
                                            Else
                                                '' If it is a - direction
                                                If startingPointDistance <= Side1.GetDistAtPoint(side1BeginPoint) And startingPointDistance >= Side1.GetDistAtPoint(side1EndPoint) Then
                                                    '' If your line points fall inside the original entity Extents (Width) then draw.
                                                    If slashLine.Length >= _tolerance Then
                                                        ' Mirror of the "+" branch. In the "-" direction the
                                                        ' begin point has the larger arc length, so the two
                                                        ' bounds swap roles.
                                                        If _xData IsNot Nothing Then
                                                            slashLine.XData = _xData
                                                        End If

                                                        If _pavementMarking.PavementPayItem.Attributes.Layer <> Nothing Then
                                                            Dim tempLayerTable As LayerTable = CType(civilTran.GetObject(civilDoc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                                                            If tempLayerTable.Has(_pavementMarking.PavementPayItem.Attributes.Layer) = True Then
                                                                slashLine.Layer = _pavementMarking.PavementPayItem.Attributes.Layer
                                                            End If
                                                        End If

                                                        slashLine.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                                        slashLine.LineWeight = LineWeight.ByLayer
                                                        slashLine.Linetype = "ByLayer"
                                                        arrayObjectIds.Add(acBlkTblRec.AppendEntity(slashLine))
                                                        civilTran.AddNewlyCreatedDBObject(slashLine, True)
                                                    Else
                                                        civilEd.WriteMessage(vbCrLf & "Line too short")
                                                    End If
                                                Else
                                                    validDirection = True
                                                End If
                                            End If
                                        Else
                                            ' A missing crossing on either side ends the pass.
                                            validDirection = True
                                        End If
                                    Else
                                        validDirection = True
                                    End If
                                Else
                                    ' The next start is the previous start moved by the signed
                                    ' spacing along Side1, whatever the stripe's angle. Example:
                                    ' rPoint at 40 with spacing 2.5 gives 42.5 in pass 0 and 37.5
                                    ' in pass 1.
                                    Dim distance As Double = Side1.GetDistAtPoint(rPoint) + distanceBetweenMarkings
                                    If direction = "+" Then
                                        '' If it is a + direction
                                        If distance >= Side1.GetDistAtPoint(side1BeginPoint) And distance <= Side1.GetDistAtPoint(side1EndPoint) Then


                                            '' If your line points fall inside the original entity Extents (Width) then draw.
                                            rPoint = Side1.GetPointAtDist(distance)

                                        Else
                                            ' Outside the span, the pass stops and rPoint stays at
                                            ' the last start that was tried inside it.
                                            validDirection = True
                                        End If
                                    Else
                                        '' If it is a - direction
                                        If distance <= Side1.GetDistAtPoint(side1BeginPoint) And distance >= Side1.GetDistAtPoint(side1EndPoint) Then

                                            '' If your line points fall inside the original entity Extents (Width) then draw.
                                            rPoint = Side1.GetPointAtDist(distance)

                                        Else
                                            validDirection = True
                                        End If
                                    End If

                                    ' Builds the stripe at the new rPoint with the same
                                    ' chord-and-rotate steps as CreateSlashLine, reusing the
                                    ' difAngle it left.
                                    If validDirection = False Then
                                        'Build a polyLine2d object between the lines
                                        Try
                                            If slashLine IsNot Nothing Then
                                                slashLine.Dispose()
                                            End If

                                            ''  If sucessful then make scurve1TempPoint equal to the Sidelength1 before the rPoint so 
                                            ''  you have a new temp point to check for direction.
                                            Dim tempPoint As Point3d = GetrPoint(rPoint, direction, Side1.StartPoint, Side1.EndPoint)

                                            ''  Rotate the temp first original curve reference point point from the original curve round to the back
                                            ''  of the first original curve to come up with a new point to draw the Slash Line to. Line O = original
                                            Dim oLine As Line = RotateLine(rPoint, tempPoint, difAngle)

                                            ' oLine is Side1's local chord rotated by the fixed
                                            ' difAngle, so it keeps the reference stripe's angle
                                            ' to Side1. On a straight Side1 that is the same
                                            ' absolute angle; on a curved one it turns with the
                                            ' curve. The crossing is found with oLine extended.
                                            Dim side2SlashPoint1 As Point3d = GetIntersectPoint(Side2, oLine)


                                            Dim vertexes As Point3dCollection = New Point3dCollection
                                            ' No crossing leaves fewer than two vertices and ends
                                            ' the pass. CouldNotIntersect is not set on this path.
                                            If side2SlashPoint1 <> New Point3d Then
                                                vertexes.Add(rPoint)
                                                vertexes.Add(side2SlashPoint1)
                                            End If
                                            If vertexes.Count > 1 Then
                                                slashLine = New Polyline2d(Poly2dType.SimplePoly, vertexes, 0, False, 0, 0, Nothing)
                                            Else
                                                slashLine = Nothing
                                            End If
                                            If slashLine Is Nothing Then
                                                validDirection = True
                                            Else
                                                '' If you successfully created the Line object
                                                '' Then add the Xdata
                                                '' Then add the Layer Marking Pay Item associated with the Xdata
                                                '' Then add it to the current view.
                                                If slashLine.Length >= _tolerance Then
                                                    ' Reached only when the stripe meets the tolerance.
                                                    ' Shorter stripes here are skipped without a message
                                                    ' and stepping continues.
                                                    If _xData IsNot Nothing Then
                                                        slashLine.XData = _xData
                                                    End If
                                                    If _pavementMarking.PavementPayItem.Attributes.Layer <> Nothing Then
                                                        Dim tempLayerTable As LayerTable = CType(civilTran.GetObject(civilDoc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                                                        If tempLayerTable.Has(_pavementMarking.PavementPayItem.Attributes.Layer) = True Then
                                                            slashLine.Layer = _pavementMarking.PavementPayItem.Attributes.Layer
                                                        End If
                                                    End If


                                                    slashLine.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                                    slashLine.LineWeight = LineWeight.ByLayer
                                                    slashLine.Linetype = "ByLayer"
                                                    arrayObjectIds.Add(acBlkTblRec.AppendEntity(slashLine))
                                                    civilTran.AddNewlyCreatedDBObject(slashLine, True)
                                                End If
                                            End If
                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                            ' Errors are printed and the loop goes on. rPoint has
                                            ' already moved, so the next iteration tries the
                                            ' following position.
                                            civilEd.WriteMessage("ERROR: " & ex.Message)
                                        Catch ex As Exception
                                            civilEd.WriteMessage("ERROR: " & ex.Message)
                                        End Try
                                    End If


                                End If

                                ' A pass that has ended releases the last stripe it built.
                                If validDirection = True Then
                                    If slashLine IsNot Nothing Then
                                        slashLine.Dispose()
                                    End If
                                End If
                                count += 1
                                ' count is used only for this debug output.
                                Debug.WriteLine("Count: " & count.ToString)
                            End While

                            If slashLine IsNot Nothing Then
                                slashLine.Dispose()
                            End If
                            ' Reports only failures from CreateSlashLine, because only it sets the
                            ' flag.
                            If CouldNotIntersect Then
                                civilEd.WriteMessage(vbCrLf & "One or more separator lines could not intersect with side 2. This could be caused by the angle chosen for the separator lines.")
                            End If
                        Next       ' Final End For (End of the complete loop.)

                        ' Group opens its own transaction nested inside civilTran, so it can see
                        ' the stripes just appended. Its commit joins civilTran and is undone if
                        ' civilTran is not committed.
                        Group(civilDoc, arrayObjectIds)
                        civilTran.Commit()
                    Catch ex As Exception
                        ' Commit is skipped on this path, so disposing the transaction discards
                        ' everything drawn in this call.
                        civilEd.WriteMessage(vbCrLf & "Something broke when placing separator lines.")
                    Finally
                        If slashLine IsNot Nothing Then
                            slashLine.Dispose()
                        End If
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Default case
        End Try
    End Sub

#Region "FUNCTIONS"
    ''' <summary>
    ''' Returns SlashAngle minus the angle of a 0.001-long chord of Side1 starting at tempPoint. The
    ''' chord steps forward for "+" and backward for "-". Example: Side1 along +X, direction "+",
    ''' SlashAngle π/3 gives a chord angle of 0 and a result of π/3. tempPoint is untyped, so its
    ''' member access is late-bound.
    ''' </summary>
    Private Function CalculateDifAngle(tempPoint) As Double
        Dim tempPoint2 As New Point3d(tempPoint.X + 0.001, tempPoint.Y, tempPoint.Z)
        Dim point3 As Point3d
        Dim direction As String = GetDirection(Side1, Side1.GetClosestPointTo(BeginPoint, False), Side1.GetClosestPointTo(EndPoint, False))
        If direction = "+" Then
            point3 = Side1.GetPointAtDist(Side1.GetDistAtPoint(tempPoint) + 0.001)
        Else
            point3 = Side1.GetPointAtDist(Side1.GetDistAtPoint(tempPoint) - 0.001)
        End If
        Dim cLine As New Line(tempPoint, point3)
        Return (SlashAngle - cLine.Angle)
    End Function

    ''' <summary>
    ''' Draws markers in its own committed transaction: green circles of radius 0.25 at the two
    ''' points, oLine in lime green and rLine in magenta. The two lines passed in become part of
    ''' model space.
    ''' </summary>
    Private Sub DebugLines(civilDoc As Document, tempPoint As Point3d, side2SlashPoint As Point3d, oLine As Line, rLine As Line)
        Dim civilDb As Database = civilDoc.Database
        Using civilTran As Transaction = civilDb.TransactionManager.StartTransaction()

            Dim acBlkTbl As BlockTable
            acBlkTbl = civilTran.GetObject(civilDb.BlockTableId, OpenMode.ForWrite)

            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = civilTran.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            Dim someCircle As New Circle(tempPoint, Vector3d.ZAxis, 0.25)
            someCircle.Color = Color.FromColor(System.Drawing.Color.Green)
            acBlkTblRec.AppendEntity(someCircle)
            civilTran.AddNewlyCreatedDBObject(someCircle, True)

            Dim otherSideCircle As New Circle(side2SlashPoint, Vector3d.ZAxis, 0.25)
            otherSideCircle.Color = Color.FromColor(System.Drawing.Color.Green)
            acBlkTblRec.AppendEntity(otherSideCircle)
            civilTran.AddNewlyCreatedDBObject(otherSideCircle, True)

            oLine.Color = Color.FromColor(System.Drawing.Color.LimeGreen)
            acBlkTblRec.AppendEntity(oLine)
            civilTran.AddNewlyCreatedDBObject(oLine, True)

            rLine.Color = Color.FromColor(System.Drawing.Color.Magenta)
            acBlkTblRec.AppendEntity(rLine)
            civilTran.AddNewlyCreatedDBObject(rLine, True)

            civilTran.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the point 0.001 along Side1 from tempPoint, in the given direction. It steps the
    ''' other way when the forward step would leave the bounds. The callers pass Side1's own start
    ''' and end, so the bounds are 0 and the curve length.
    ''' </summary>
    Private Function GetrPoint(tempPoint As Point3d, direction As String, side1BeginPoint As Point3d, side1EndPoint As Point3d) As Point3d
        Dim point3 As Point3d
        Dim distance As Double = Side1.GetDistAtPoint(tempPoint) + 0.001
        If direction = "+" Then
            '' If it is a + direction
            If distance >= Side1.GetDistAtPoint(side1BeginPoint) And distance <= Side1.GetDistAtPoint(side1EndPoint) Then
                '' If your line points fall inside the original entity Extents (Width) then draw.
                point3 = Side1.GetPointAtDist(Side1.GetDistAtPoint(tempPoint) + 0.001)
            Else
                ' "+" case at the far end. Example: on a curve of length 100 with tempPoint at
                ' 99.9995, the step to 100.0005 is out of bounds, so the point at 99.9985 is
                ' returned. The chord then points backward and its angle differs by π.
                point3 = Side1.GetPointAtDist(Side1.GetDistAtPoint(tempPoint) - 0.001)
            End If
        Else
            '' If it is a - direction
            If distance <= Side1.GetDistAtPoint(side1BeginPoint) And distance >= Side1.GetDistAtPoint(side1EndPoint) Then
                '' If your line points fall inside the original entity Extents (Width) then draw.
                point3 = Side1.GetPointAtDist(Side1.GetDistAtPoint(tempPoint) - 0.001)
            Else
                ' With the curve's own start and end as bounds, the "-" test needs a distance of
                ' at most 0 and at least the curve length. The distance here is always at least
                ' 0.001, so on a curve of positive length this branch runs and the point steps
                ' forward.
                point3 = Side1.GetPointAtDist(Side1.GetDistAtPoint(tempPoint) + 0.001)
            End If
        End If

        Return point3
    End Function

    ''' <summary>
    ''' Builds the first stripe at tempPoint: a chord from GetrPoint, the difAngle that turns it to
    ''' SlashAngle (stored in the field), the rotated line's crossing with Side2, and a two-vertex
    ''' Polyline2d between them. The result is not in the database, so the caller appends or
    ''' disposes it. Nothing is returned when there is no crossing (setting CouldNotIntersect) or on
    ''' any exception.
    ''' </summary>
    Private Function CreateSlashLine(tempPoint As Point3d, civilDoc As Document) As Polyline2d
        Dim civilDb As Database = civilDoc.Database
        Dim slashLine As Polyline2d = Nothing
        Using civilTran As Transaction = civilDb.TransactionManager.StartTransaction()
            Dim side1OffSetEntity As Curve = Nothing
            Dim side1OffSetEntities As New DBObjectCollection
            Dim reverseSide1Line As Line = Nothing

            Dim acBlkTbl As BlockTable
            acBlkTbl = civilTran.GetObject(civilDb.BlockTableId, OpenMode.ForWrite)

            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = civilTran.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Try
                Dim side2BeginPoint As Point3d = Side2.GetClosestPointTo(BeginPoint, False)
                Dim tempPoint2 As New Point3d(tempPoint.X + 0.001, tempPoint.Y, tempPoint.Z)

                side1OffSetEntities = Side1.GetOffsetCurves(0.00001)
                If side1OffSetEntities.Count > 0 Then
                    side1OffSetEntity = side1OffSetEntities(0)
                End If
                ''  Create a temp point to test the direction
                Dim tempPoint3 As Point3d

                ''  Use side 1 multistate begin point and end point.
                Dim direction As String = GetDirection(Side1, Side1.GetClosestPointTo(BeginPoint, False), Side1.GetClosestPointTo(EndPoint, False))
                tempPoint3 = GetrPoint(tempPoint, direction, Side1.StartPoint, Side1.EndPoint)

                ''  Use slash angle and difference between current
                ''  line that is drawn at 0 angle to Calculate a dif angle to rotate.

                Dim cLine As New Line(tempPoint, tempPoint3)
                ' Rotating the chord by SlashAngle minus its own angle leaves the new line at
                ' exactly SlashAngle. Example: a chord at 0.3 rad with SlashAngle 1.0 gives
                ' difAngle 0.7 and a line at 1.0.
                difAngle = (SlashAngle - cLine.Angle)

                ''  Rotate the line Around tempPoint to amount of angle difAngle
                reverseSide1Line = RotateLine(tempPoint, tempPoint3, difAngle)

                ''  Find the intersect point of original curve and rotated line.
                Dim side2SlashPoint As Point3d = GetIntersectPoint(Side2, reverseSide1Line)
                ''  Make polyline points
                Dim apoint3Col As Point3dCollection = New Point3dCollection
                If side2SlashPoint <> New Point3d Then
                    apoint3Col.Add(tempPoint)
                    apoint3Col.Add(side2SlashPoint)
                Else
                    CouldNotIntersect = True
                End If


                ''  Add the points above and make Slash line object 'slashLine', it is drawn from tempPoint 
                'to where the rotated line crosses side 2.
                '' Build a polyLine2d object between the lines

                If apoint3Col.Count > 1 Then
                    slashLine = New Polyline2d(Poly2dType.SimplePoly, apoint3Col, 0, False, 0, 0, Nothing)
                End If

            Catch ex As Exception
                ' The Finally block still runs, and the transaction is disposed without a commit.
                Return Nothing
            Finally
                ' Temporary curves that never entered the database are disposed whether or not an
                ' exception occurred.
                If reverseSide1Line IsNot Nothing Then
                    reverseSide1Line.Dispose()
                End If
                If side1OffSetEntity IsNot Nothing Then
                    side1OffSetEntity.Dispose()
                End If
                If side1OffSetEntities.Count > 0 Then
                    For Each ent As DBObject In side1OffSetEntities
                        ent.Dispose()
                    Next
                End If
            End Try

            ' Nothing was added in this transaction, so the commit only closes it.
            civilTran.Commit()

        End Using
        Return slashLine

    End Function
    ''' <summary>
    ''' Rotates rotatePoint counterclockwise about pivotPoint in the XY plane and returns a Line
    ''' from the pivot through the result. Example: pivot (1,1), point (1.001,1) and angle π/2 give
    ''' (1,1.001). The new point's Z is always 0.
    ''' </summary>
    Private Function RotateLine(pivotPoint As Point3d, rotatePoint As Point3d, angle As Double) As Line
        Dim tempX As Double = (rotatePoint.X - pivotPoint.X)
        Dim tempY As Double = (rotatePoint.Y - pivotPoint.Y)
        Dim newX As Double = 0
        Dim newY As Double = 0
        Dim z As Double = 0
        Dim newPoint As Point3d

        '' rotation on z axis counterclockwise by angle

        newX = pivotPoint.X + (tempX * Math.Cos(angle) - tempY * Math.Sin(angle))
        newY = pivotPoint.Y + (tempX * Math.Sin(angle) + tempY * Math.Cos(angle))

        newPoint = New Point3d(newX, newY, z)

        Dim newLine As New Line(pivotPoint, newPoint)
        ' Extends the line to parameter 10. GetIntersectPoint extends it further anyway, so this
        ' length does not limit where Side2 is found.
        newLine.Extend(10)

        Return newLine

    End Function

    ''' <summary>
    ''' The ExtendThis option applies to ent2, the curve IntersectWith is called on, so ent2 is
    ''' treated as unbounded and ent1 is used as it stands. It returns the first point found, or the
    ''' origin when there is none.
    ''' </summary>
    Private Function GetIntersectPoint(ent1 As Curve, ent2 As Curve) As Point3d
        ''  Get intersect point of two objects
        Dim acPtColVar As Point3dCollection = New Point3dCollection
        Dim pointVar As Point3d = New Point3d()
        ent2.IntersectWith(ent1, Intersect.ExtendThis, acPtColVar, IntPtr.Zero, IntPtr.Zero)
        If Not acPtColVar Is Nothing Then
            If acPtColVar.Count > 0 Then
                pointVar = acPtColVar.Item(0)
            End If
        End If

        Return pointVar
    End Function
    ''' <summary>
    ''' Neither curve is extended: OnBothOperands counts only crossings on both curves as drawn,
    ''' computed in projection onto the XY plane. It returns the first point, or the origin when
    ''' there is none.
    ''' </summary>
    Private Function GetIntersectionPointExtendBothOperands(ent1 As Curve, ent2 As Curve) As Point3d
        ''  Get intersect point of two objects
        Dim acPtColVar As Point3dCollection = New Point3dCollection
        Dim plane As New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1))
        Dim thisGSM As IntPtr = New IntPtr(Convert.ToInt32(0))
        Dim otherGSM As IntPtr = New IntPtr(Convert.ToInt32(0))
        Dim pointVar As Point3d = New Point3d()
        ent1.IntersectWith(ent2, Intersect.OnBothOperands, plane, acPtColVar, IntPtr.Zero, IntPtr.Zero)
        If Not acPtColVar Is Nothing Then
            If acPtColVar.Count > 0 Then
                pointVar = acPtColVar.Item(0)
            End If
        End If

        Return pointVar
    End Function
    ''' <summary>
    ''' Both curves are treated as unbounded. It returns the first crossing, or the origin when
    ''' there is none.
    ''' </summary>
    Private Function GetIntersectPointExtendBoth(ent1 As Curve, ent2 As Curve) As Point3d
        ''  Get intersect point of two objects
        Dim acPtColVar As Point3dCollection = New Point3dCollection
        Dim thisGSM As IntPtr = New IntPtr(Convert.ToInt32(0))
        Dim otherGSM As IntPtr = New IntPtr(Convert.ToInt32(0))
        Dim pointVar As Point3d = New Point3d()
        ent1.IntersectWith(ent2, Intersect.ExtendBoth, acPtColVar, thisGSM, otherGSM)
        If Not acPtColVar Is Nothing Then
            If acPtColVar.Count > 0 Then
                pointVar = acPtColVar.Item(0)
            End If
        End If

        Return pointVar
    End Function

    ''' <summary>
    ''' ExtendArgument extends only ent2, the argument; ent1 is used as it stands. It returns the
    ''' first crossing, or the origin when there is none.
    ''' </summary>
    Private Function GetIntersectPointExtendArgument(ent1 As Curve, ent2 As Curve) As Point3d
        ''  Get intersect point of two objects
        Dim acPtColVar As Point3dCollection = New Point3dCollection
        Dim thisGSM As IntPtr = New IntPtr(Convert.ToInt32(0))
        Dim otherGSM As IntPtr = New IntPtr(Convert.ToInt32(0))
        Dim pointVar As Point3d = New Point3d()
        ent1.IntersectWith(ent2, Intersect.ExtendArgument, acPtColVar, thisGSM, otherGSM)
        If Not acPtColVar Is Nothing Then
            If acPtColVar.Count > 0 Then
                pointVar = acPtColVar.Item(0)
            End If
        End If

        Return pointVar
    End Function

    ''' <summary>
    ''' Returns "+" when point1 lies before point2 by arc length along the curve, otherwise "-".
    ''' Example: distances 10 and 90 give "+", 90 and 10 give "-", and equal distances give "-".
    ''' </summary>
    Private Function GetDirection(entity As Curve, point1 As Point3d, point2 As Point3d) As String
        Dim direction As String = String.Empty
        If entity.GetDistAtPoint(point1) < entity.GetDistAtPoint(point2) Then
            direction = "+"
        Else
            direction = "-"
        End If
        Return direction
    End Function

    ''' <summary>
    ''' Prompts for one entity and returns it open for read in the caller's transaction, so it must
    ''' be used before that transaction ends. Returns Nothing when the prompt does not end with OK,
    ''' such as on cancel.
    ''' </summary>
    Function GetEntity(civilTran As Transaction,
                       civilEd As Editor, message As String) As DBObject

        Dim CurveObj As DBObject = Nothing

        Dim PromptEntityOptions1 As PromptEntityOptions = New _
            PromptEntityOptions(ControlChars.CrLf & message)
        Dim PromptEntityResult1 As PromptEntityResult = _
            civilEd.GetEntity(PromptEntityOptions1)

        ' Open the entity for read 

        If PromptEntityResult1.Status = PromptStatus.OK Then
            CurveObj = civilTran.GetObject(
          PromptEntityResult1.ObjectId, OpenMode.ForRead)
        End If
        Return CurveObj
    End Function

    ''' <summary>
    ''' Shows the editor's default selection prompt. Returns the selection set only when the prompt
    ''' ends with OK, otherwise Nothing.
    ''' </summary>
    Function GetEntitySelectionSet(civilTran As Transaction, civilEd As Editor, message As String) As SelectionSet

        Dim CurveSS As SelectionSet = Nothing

        Dim promptSelResult As PromptSelectionResult = civilEd.GetSelection()

        If promptSelResult.Status = PromptStatus.OK Then
            CurveSS = promptSelResult.Value
        End If

        Return CurveSS
    End Function

    ''' <summary>
    ''' Puts all the given entities into a new selectable group under the first free name. The
    ''' dictionary is upgraded to write only once a name is found.
    ''' </summary>
    Private Sub Group(doc As Document, ids As ObjectIdCollection)
        ''  Group each separator line made make the grips easier to manipulate.

        'Get the current document and database
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        ' Start a transaction
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim gp As DBDictionary = DirectCast(tr.GetObject(db.GroupDictionaryId, OpenMode.ForRead), DBDictionary)

            Dim groupName As String = "UnnamedStriping"
            Dim count As Integer = 0
            Dim isGroupNameValid As Boolean = False
            ' Tries "UnnamedStriping", then "UnnamedStriping1", "UnnamedStriping2" and so on,
            ' printing a message for each name already taken.
            Do
                Try
                    If gp.Contains(groupName) Then
                        ed.WriteMessage(vbCrLf & "Group name already exists, trying different name..." & vbCrLf)
                        count += 1
                        groupName = "UnnamedStriping" & count
                        isGroupNameValid = False

                    Else
                        ed.WriteMessage(vbCrLf & "Created group with name: " & groupName & vbCrLf)
                        isGroupNameValid = True
                        Exit Do
                    End If
                    ' The limit is checked after the counter rises. When "UnnamedStriping99" is
                    ' taken, count becomes 100 and the loop stops without trying
                    ' "UnnamedStriping100".
                    If count >= 100 Then
                        ed.WriteMessage(vbCrLf & "Could not find a suitable group name, you will have to manually create the group." & vbCrLf)
                        isGroupNameValid = False
                        Exit Do
                    End If
                Catch ex As Exception
                    ed.WriteMessage(vbCrLf & "Invalid group name, trying different name..." & vbCrLf)
                    isGroupNameValid = False
                End Try
            Loop While Not isGroupNameValid

            If isGroupNameValid Then
                ' The string is the group's description, and True makes the group selectable.
                Dim gr As New Group("Striping group with no name.", True)
                gp.UpgradeOpen()
                Dim newGroupID As ObjectId = gp.SetAt(groupName, gr)
                tr.AddNewlyCreatedDBObject(gr, True)
                Dim acBlkTbl As BlockTable
                acBlkTbl = tr.GetObject(db.BlockTableId, OpenMode.ForRead)

                Dim acBlkTblRec As BlockTableRecord
                acBlkTblRec = tr.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                ' Index 0 places all the stripes at the start of the new, empty group.
                gr.InsertAt(0, ids)
                ' Commit is reached only when a name was found. Otherwise the transaction is
                ' disposed and the stripes stay in the drawing ungrouped.
                tr.Commit()
            End If

        End Using
    End Sub

#End Region 'FUNCTIONS'

End Class
