' Draws open three-vertex chevron polylines into model space of the active AutoCAD drawing,
' filling the area between two boundary curves, and collects them into a named group. Callers
' first set the properties (Side1 and Side2, directly or through CreateSideFromSelectionSet, plus
' DivergeMergePoint, BreakingLinePoint, DistanceBetweenChevrons, Tolerance, Type, PavementMarking
' and optional XData) and then call DrawChevrons. DrawChevrons gets a point list from
' CreateBreakLine, which samples a path between the sides from DivergeMergePoint toward
' BreakingLinePoint and may move BreakingLinePoint as a side effect. It turns that list into an
' in-memory Polyline2d and passes it to CreateChevs, which steps along it and appends one chevron
' per step. The returned ids go to Group, and every helper transaction on the way is nested inside
' the one DrawChevrons starts, so nothing persists unless that outer transaction commits.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports System.Math
Imports PayItemDataBase
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class DrawPavementMarkingChevrons

#Region "Properties"
    ''' <summary>
    ''' Source of the target layer name: CreateChevs reads PavementPayItem.Attributes.Layer from it
    ''' for every chevron that passes the Tolerance check, so it has to be set before drawing
    ''' whenever a chevron can be kept.
    ''' </summary>
    Private _pavementMarking As PavementMarking
    Public Property PavementMarking() As PavementMarking
        Get
            Return _pavementMarking
        End Get
        Set(ByVal value As PavementMarking)
            _pavementMarking = value
        End Set
    End Property

    ''' <summary>
    ''' Spacing, in drawing units along the apex path, between chevron apexes in CreateChevs;
    ''' CreateBreakLine also samples the path every tenth of this value, so a spacing of 20 gives
    ''' path points every 2 units.
    ''' </summary>
    Private _distanceBetweenChevrons As Double
    Public Property DistanceBetweenChevrons() As Double
        Get
            Return _distanceBetweenChevrons
        End Get
        Set(ByVal value As Double)
            _distanceBetweenChevrons = value
        End Set
    End Property

    ''' <summary>
    ''' Minimum total length a chevron polyline (both arms together) must reach to be added to the
    ''' drawing; shorter ones are built, then discarded.
    ''' </summary>
    Private _tolerance As Double
    Public Property Tolerance() As Double
        Get
            Return _tolerance
        End Get
        Set(ByVal value As Double)
            _tolerance = value
        End Set
    End Property

    ''' <summary>
    ''' Far end of the straight reference line that starts at DivergeMergePoint. CreateBreakLine
    ''' overwrites it, pulling it back one unit at a time toward DivergeMergePoint until a
    ''' perpendicular through it crosses both sides, and CreateChevs later reads the updated value
    ''' when it works out each side's direction.
    ''' </summary>
    Private _breakingLinePoint As Point3d
    Public Property BreakingLinePoint() As Point3d
        Get
            Return _breakingLinePoint
        End Get
        Set(ByVal value As Point3d)
            _breakingLinePoint = value
        End Set
    End Property

    ''' <summary>
    ''' Start of the reference line and of the chevron run, where the two sides meet; CreateChevs
    ''' measures positions along each side from that side's point closest to it.
    ''' </summary>
    Private _divergeMergePoint As Point3d
    Public Property DivergeMergePoint() As Point3d
        Get
            Return _divergeMergePoint
        End Get
        Set(ByVal value As Point3d)
            _divergeMergePoint = value
        End Set
    End Property

    ''' <summary>
    ''' Chevron orientation is driven by Type, not by this flag; the shown code reads it only in the
    ''' debug output of TestIntersect.
    ''' </summary>
    Private _isDiverge As Boolean
    Public Property IsDiverge() As Boolean
        Get
            Return _isDiverge
        End Get
        Set(ByVal value As Boolean)
            _isDiverge = value
        End Set
    End Property

    ''' <summary>
    ''' First boundary curve. Both sides must be set before DrawChevrons, because every
    ''' intersection, distance and direction test uses them; CreateSideFromSelectionSet replaces it
    ''' with a polyline built from Side1SelectionSet.
    ''' </summary>
    Private _side1 As Curve
    Public Property Side1() As Curve
        Get
            Return _side1
        End Get
        Set(ByVal value As Curve)
            _side1 = value
        End Set
    End Property

    ''' <summary>
    ''' Second boundary curve, used the same way as Side1 and replaced by CreateSideFromSelectionSet
    ''' when it is called with isSide1 False.
    ''' </summary>
    Private _side2 As Curve
    Public Property Side2() As Curve
        Get
            Return _side2
        End Get
        Set(ByVal value As Curve)
            _side2 = value
        End Set
    End Property

    ''' <summary>
    ''' Curves that CreateSideFromSelectionSet chains, in enumeration order, into Side1.
    ''' </summary>
    Private _side1SelectionSet As SelectionSet
    Public Property Side1SelectionSet() As SelectionSet
        Get
            Return _side1SelectionSet
        End Get
        Set(ByVal value As SelectionSet)
            _side1SelectionSet = value
        End Set
    End Property

    ''' <summary>
    ''' Curves that CreateSideFromSelectionSet chains, in enumeration order, into Side2.
    ''' </summary>
    Private _side2SelectionSet As SelectionSet
    Public Property Side2SelectionSet() As SelectionSet
        Get
            Return _side2SelectionSet
        End Get
        Set(ByVal value As SelectionSet)
            _side2SelectionSet = value
        End Set
    End Property

    ''' <summary>
    ''' Extended data copied onto each chevron that is kept; when it is set, CreateChevs first calls
    ''' AddRegAppTableRecord on an XData helper with the current transaction and document.
    ''' </summary>
    Private _xData As ResultBuffer
    Public Property XData() As ResultBuffer
        Get
            Return _xData
        End Get
        Set(ByVal value As ResultBuffer)
            _xData = value
        End Set
    End Property

    ''' <summary>
    ''' Decides, once per run, which of the two 45-degree diagonals through the first apex each arm
    ''' follows: Diverge takes the diagonal that meets the side farther from the merge point,
    ''' measured along the side toward BreakingLinePoint, and Merge takes the nearer one.
    ''' </summary>
    Public Enum ChevronType
        Merge
        Diverge
    End Enum
    ''' <summary>
    ''' Backing field read directly by both CreateChevs overloads; it defaults to Merge, the enum's
    ''' first member.
    ''' </summary>
    Private _type As ChevronType
    Public Property Type() As ChevronType
        Get
            Return _type
        End Get
        Set(ByVal value As ChevronType)
            _type = value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Sets nothing: curves, selection sets, XData and PavementMarking start as Nothing, distances
    ''' and tolerance as zero, points at the origin, and Type as Merge.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the whole job under a document lock and one transaction. CreateBreakLine and
    ''' CreateChevs each open their own transaction, and Group opens another, all nested inside this
    ''' one, so chevrons and group are written only when this transaction commits. Any exception,
    ''' including the one raised when CreateBreakLine returns Nothing, abandons the outer
    ''' transaction, which rolls back the nested work, and is reported on the command line.
    ''' </summary>
    Public Sub DrawChevrons()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim ids As New ObjectIdCollection

        Try
            ' The lock is held across all nested transactions opened by CreateBreakLine,
            ' CreateChevs and Group.
            Using lock As DocumentLock = doc.LockDocument
                Using tr As Transaction = db.TransactionManager.StartTransaction
                    Dim bt As BlockTable = tr.GetObject(db.BlockTableId,
                                                        OpenMode.ForWrite)
                    Dim btr As BlockTableRecord = tr.GetObject(
                                                    bt(BlockTableRecord.ModelSpace),
                                                    OpenMode.ForWrite)

                    ' Temporary path polyline; it is never appended to the database, so it is
                    ' disposed in the Finally block rather than by the transaction.
                    Dim breakLine As Polyline2d = Nothing
                    Dim breakLinePoint As Point3dCollection = CreateBreakLine()

                    Try

                        If Not (breakLinePoint Is Nothing) Then
                            ' Open polyline through the sampled path points with zero elevation
                            ' and widths; CreateChevs uses it only for distance and closest-point
                            ' queries.
                            breakLine = New Polyline2d(Poly2dType.SimplePoly,
                                                       breakLinePoint,
                                                       0.0, False, 0.0, 0.0, Nothing)
                            ids = CreateChevs(breakLine)
                        Else
                            ' CreateBreakLine swallows its own errors and returns Nothing, so this
                            ' throw is what surfaces that failure in the message below.
                            Throw New Exception("Error creating breakline.")
                        End If

                    Catch ex As Exception
                        Throw ex
                    Finally
                        If Not (breakLine Is Nothing) Then breakLine.Dispose()
                    End Try

                    'Group the chevrons together
                    Group(doc, ids)
                    ' Committing here makes the nested work from CreateChevs and Group permanent;
                    ' if Group skipped its own commit, the chevrons still persist without a group.
                    tr.Commit()

                End Using

            End Using
            ' Redraws after the lock and transaction are released so the new chevrons appear.
            Application.UpdateScreen()

        Catch ex As Exception
            ed.WriteMessage("Error creating chevrons: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Prompts for a general selection and returns the set, or Nothing when the prompt ends with
    ''' any status other than OK, such as a cancel.
    ''' </summary>
    Public Function GetEntitySelectionSet(ByVal civilTran As Transaction,
                             ByVal civilEd As Editor,
                             ByVal message As String) As SelectionSet

        Dim selection As SelectionSet = Nothing

        Dim selectionResult As PromptSelectionResult = civilEd.GetSelection()
        If selectionResult.Status = PromptStatus.OK Then
            selection = selectionResult.Value
        End If

        Return selection

    End Function

    ''' <summary>
    ''' Returns the first point where l, extended as an infinite curve by ExtendThis, meets side
    ''' without extending side. When nothing is found the default Point3d at the origin comes back,
    ''' which is what the `&lt;&gt; Nothing` tests in CreateBreakLine detect, since comparing a
    ''' structure with Nothing compares it with its default value.
    ''' </summary>
    Private Function GetIntersectPoint(ByVal side As Curve, ByVal l As Curve) As Point3d

        Dim ptCollection As New Point3dCollection
        Dim intPtrZero1 As IntPtr = IntPtr.Zero
        Dim intPtrZero2 As IntPtr = IntPtr.Zero

        Dim intPt1 As New Point3d

        l.IntersectWith(side, Intersect.ExtendThis, ptCollection,
                        intPtrZero1, intPtrZero2)

        If Not (ptCollection Is Nothing) Then
            If ptCollection.Count > 0 Then
                intPt1 = ptCollection(0)
            End If
        End If

        Return intPt1

    End Function

    ''' <summary>
    ''' Collects every point where ent2, extended by ExtendThis, meets ent1 as drawn; callers pass
    ''' the short construction line second so that only it is extended. The collection is empty, not
    ''' Nothing, when there is no crossing.
    ''' </summary>
    Private Function GetIntersectPoints(ByVal ent1 As Entity, ByVal ent2 As Entity) As Point3dCollection

        Dim ptCollection As New Point3dCollection
        Dim intPtrZero1 As IntPtr = IntPtr.Zero
        Dim intPtrZero2 As IntPtr = IntPtr.Zero

        ent2.IntersectWith(ent1, Intersect.ExtendThis, ptCollection,
                        intPtrZero1, intPtrZero2)

        Return ptCollection

    End Function

    ''' <summary>
    ''' Tells whether a curve's own parameterization runs from point1 toward point2: "+" when point1
    ''' sits at or before point2 by distance from the curve start, "-" otherwise. For example,
    ''' distances 5 and 80 give "+", 80 and 5 give "-", and equal distances give "+". Both points
    ''' must lie on the curve, which is why callers pass closest points.
    ''' </summary>
    Private Function GetDirection(ByVal entity As Curve,
                                  ByVal point1 As Point3d,
                                  ByVal point2 As Point3d) As String

        Dim direction As String = String.Empty

        If entity.GetDistAtPoint(point1) <= entity.GetDistAtPoint(point2) Then
            direction = "+"
        Else
            direction = "-"
        End If

        Return direction

    End Function

    ''' <summary>
    ''' Rotates rotatePoint counterclockwise about pivotPoint by angle radians in the XY plane and
    ''' returns a new line from the pivot to the rotated point, so its length equals the
    ''' pivot-to-rotatePoint distance and its Z is forced to 0. Example: pivot (0,0,0), point
    ''' (0,1,0), angle PI/4 gives (-0.707, 0.707, 0). The caller owns and must dispose the returned
    ''' line.
    ''' </summary>
    Private Function RotateLine(ByVal pivotPoint As Point3d,
                                ByVal rotatePoint As Point3d,
                                ByVal angle As Double) As Line

        Dim xDist As Double = rotatePoint.X - pivotPoint.X
        Dim yDist As Double = rotatePoint.Y - pivotPoint.Y
        Dim pointX As Double = 0.0
        Dim pointY As Double = 0.0
        Dim pointZ As Double = 0.0
        Dim pivotX As Double = 0.0
        Dim pivotY As Double = 0.0

        ' Standard 2D rotation of the offset vector; pivotX and pivotY hold the rotated point, not
        ' the pivot.
        pivotX = pivotPoint.X + ((xDist * Cos(angle)) -
                                 (yDist * Sin(angle)))

        pivotY = pivotPoint.Y + ((xDist * Sin(angle)) +
                                 (yDist * Cos(angle)))

        Dim rtnPoint As New Point3d(pivotX, pivotY, pointZ)
        Dim l As New Line(pivotPoint, rtnPoint)

        Return l

    End Function


    ''' <summary>
    ''' Builds the chevron apex path. A straight line l runs from DivergeMergePoint to
    ''' BreakingLinePoint, and a 0.01-unit offset of it gives, via closest points, short lines
    ''' perpendicular to l. The first loop pulls BreakingLinePoint back until its perpendicular
    ''' crosses both sides, and records where that point sits across the width between them. The
    ''' second loop walks l every tenth of DistanceBetweenChevrons and keeps that same fraction of
    ''' the local width, so the path follows the sides as they spread or narrow. Any exception makes
    ''' the function return Nothing.
    ''' </summary>
    Private Function CreateBreakLine() As Point3dCollection

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Try
            Dim pts As New Point3dCollection

            Using tr As Transaction = db.TransactionManager.StartTransaction
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId,
                                                        OpenMode.ForWrite)
                Dim btr As BlockTableRecord = tr.GetObject(
                                                    bt(BlockTableRecord.ModelSpace),
                                                    OpenMode.ForWrite)

                'Get Initial break line prior to extending.
                Dim l As New Line(DivergeMergePoint, BreakingLinePoint)

                Dim breakLine As Line = Nothing
                ' The offset curves are new in-memory objects; the first is used only as a
                ' direction reference, because the closest point on a parallel offset is the foot
                ' of a perpendicular from l.
                Dim breakLineCollection As DBObjectCollection = l.GetOffsetCurves(0.01)

                Try

                    ' Sampling step along l for the second loop; it is negated together with
                    ' direction when DivergeMergePoint lies farther along l than
                    ' BreakingLinePoint.
                    Dim offset As Double = DistanceBetweenChevrons / 10
                    Dim direction As String = "+"
                    Dim isComplete As Boolean = False

                    If l.GetDistAtPoint(DivergeMergePoint) > l.GetDistAtPoint(BreakingLinePoint) Then
                        direction = "-"
                        offset *= -1
                    End If

                    'Get first offset line
                    breakLine = TryCast(breakLineCollection(0), Line)

                    ' The offset of a Line is expected to be a Line; anything else aborts the
                    ' whole path, and the caller sees Nothing.
                    If breakLine Is Nothing Then
                        Throw New Exception("Error determining break line.")
                    End If

                    ' Perpendicular to l at BreakingLinePoint, about 0.01 long; the intersection
                    ' tests extend it infinitely, so its length does not limit where it meets the
                    ' sides.
                    Dim reverseLine As New Line(BreakingLinePoint,
                                                breakLine.GetClosestPointTo(
                                                BreakingLinePoint, False))

                    Dim side1Inter As New Point3d
                    Dim side2Inter As New Point3d

                    Dim side1Distance As Double = 0.0
                    Dim rSide1AveDistance As Double = 0.0
                    Dim side2Distance As Double = 0.0
                    Dim rSide2AveDistance As Double = 0.0
                    Dim reverseBreaklineDistance As Double = 0.0

                    Dim linePoint As Point3d = DivergeMergePoint
                    Dim offsetLinePoint As New Point3d

                    Dim distanceAtPoint As Double = 0.0
                    Dim intersectionMod As Double = 0.0

                    Try

                        'Cycle through intersection points until they no longer intersect
                        While isComplete = False
                            ' Each pass ends in one of three ways: both sides are crossed,
                            ' BreakingLinePoint moves one unit toward DivergeMergePoint and the
                            ' perpendicular is rebuilt, or the next move would leave l and the
                            ' search stops with the current perpendicular.
                            Dim doesIntersect As Boolean = False

                            'Extend break line
                            reverseLine.Extend(1)

                            'Check if intersection exists
                            If GetIntersectPoints(Side1, reverseLine).Count > 0 And
                                GetIntersectPoints(Side2, reverseLine).Count > 0 Then
                                doesIntersect = True
                            End If

                            'Test if the intersection point no longer exists, move point closer
                            If doesIntersect = False Then
                                'Extend break line to ensure it crosses both sides
                                If direction = "+" Then
                                    ' Example for the "+" case: with l 100 long and
                                    ' BreakingLinePoint at its end, the candidates are distances
                                    ' 99, 98 and so on; a candidate below 0 is outside l and ends
                                    ' the search.
                                    intersectionMod = l.GetDistAtPoint(BreakingLinePoint) - 1
                                    If intersectionMod >= l.GetDistAtPoint(l.StartPoint) And
                                        intersectionMod <= l.GetDistAtPoint(l.EndPoint) Then
                                        BreakingLinePoint = l.GetPointAtDist(l.GetDistAtPoint(BreakingLinePoint) - 1)
                                        reverseLine.Dispose()
                                        reverseLine = New Line(BreakingLinePoint,
                                                                breakLine.GetClosestPointTo(
                                                                BreakingLinePoint, False))
                                        reverseLine.Extend(1)
                                    Else
                                        isComplete = True
                                    End If
                                Else
                                    intersectionMod = l.GetDistAtPoint(BreakingLinePoint) + 1
                                    If intersectionMod <= l.GetDistAtPoint(l.StartPoint) And
                                        intersectionMod >= l.GetDistAtPoint(l.EndPoint) Then
                                        BreakingLinePoint = l.GetPointAtDist(l.GetDistAtPoint(BreakingLinePoint) - 1)
                                        reverseLine.Dispose()
                                        reverseLine = New Line(BreakingLinePoint,
                                                                breakLine.GetClosestPointTo(
                                                                BreakingLinePoint, False))
                                        reverseLine.Extend(1)
                                    Else
                                        isComplete = True
                                    End If
                                End If
                            Else
                                isComplete = True
                            End If

                        End While

                        'Get break line distance to halve the chevron length

                        'Break line intersections
                        side1Inter = GetIntersectPoint(Side1, reverseLine)
                        ' Width and position at the final break perpendicular: side1Distance below
                        ' is the side-to-side width and rSide1AveDistance the
                        ' BreakingLinePoint-to-Side1 distance; their ratio is reused at every
                        ' sample of the second loop.
                        side2Inter = GetIntersectPoint(Side2, reverseLine)


                        'Distance between side1 and side2
                        side1Distance = side1Inter.DistanceTo(side2Inter)

                        'REVERSED Distance between breaklinePoint and side1
                        rSide1AveDistance = BreakingLinePoint.DistanceTo(side1Inter)

                        'REVERSED Distance between breaklinePoint and side2
                        rSide2AveDistance = BreakingLinePoint.DistanceTo(side2Inter)

                        reverseLine.Dispose()

                    Catch ex As Exception
                        Throw ex

                    Finally
                        If Not (reverseLine Is Nothing) Then reverseLine.Dispose()
                    End Try

                    'Draw make new lines 
                    Try
                        ' The second loop starts at DivergeMergePoint (linePoint) and adds one
                        ' path point per sample whose perpendicular crosses both sides.
                        pts = New Point3dCollection
                        isComplete = False

                        'Cycle through all points
                        While isComplete = False
                            'Remaining Breakline Point
                            offsetLinePoint = breakLine.GetClosestPointTo(linePoint, False)

                            ' Perpendicular to l at the current sample, rebuilt and disposed on
                            ' each pass.
                            Dim reverseLineTwo As New Line(linePoint, offsetLinePoint)
                            reverseLineTwo.Extend(1)

                            'Checks for the existance of valid intersections
                            side1Inter = GetIntersectPoint(Side1, reverseLineTwo)
                            side2Inter = GetIntersectPoint(Side2, reverseLineTwo)

                            reverseLineTwo.Dispose()

                            ' A sample is skipped, not ended, when either side returns the default
                            ' point, so the path can have fewer points than samples.
                            If side1Inter <> Nothing And
                                side2Inter <> Nothing Then

                                Dim oLine As New Line(side1Inter, side2Inter)

                                'Distance between breakline inteersections 
                                side2Distance = side1Inter.DistanceTo(side2Inter)

                                'Chevron distance between side and breakline intersections
                                rSide2AveDistance = rSide1AveDistance / side1Distance * side2Distance

                                'Get point at offset distance
                                If oLine.GetDistAtPoint(side1Inter) < oLine.GetDistAtPoint(side2Inter) Then
                                    ' Places the point at the break point's fraction of the local
                                    ' width, measured from Side1 toward Side2. Example: width 12
                                    ' at the break perpendicular with BreakingLinePoint 4 from
                                    ' Side1 gives 1/3; at a sample where the sides are 6 apart the
                                    ' point lands 2 from Side1. oLine starts at side1Inter, so
                                    ' this branch applies whenever the two crossings differ.
                                    pts.Add(oLine.GetPointAtDist(oLine.GetDistAtPoint(side1Inter) + rSide2AveDistance))

                                Else
                                    pts.Add(oLine.GetPointAtDist(oLine.GetDistAtPoint(side1Inter) - rSide2AveDistance))


                                End If
                                oLine.Dispose()
                            End If

                            ' Projects the current sample onto l and advances by offset. Example:
                            ' DistanceBetweenChevrons 20 gives offset 2, so with BreakingLinePoint
                            ' left at distance 100 the samples run 0, 2, ..., 100 and the next
                            ' candidate, 102, ends the loop, giving at most 51 path points.
                            reverseBreaklineDistance = l.GetDistAtPoint(l.GetClosestPointTo(linePoint, False)) + offset

                            If direction = "+" Then

                                ' The bound is BreakingLinePoint's current distance on l, so a
                                ' point pulled back by the first loop also shortens the path.
                                If reverseBreaklineDistance <= l.GetDistAtPoint(BreakingLinePoint) Then
                                    linePoint = l.GetPointAtDist(reverseBreaklineDistance)
                                    isComplete = False
                                Else
                                    isComplete = True
                                End If

                            Else

                                If reverseBreaklineDistance >= l.GetDistAtPoint(BreakingLinePoint) Then
                                    linePoint = l.GetPointAtDist(reverseBreaklineDistance)
                                    isComplete = False
                                Else
                                    isComplete = True
                                End If

                            End If
                        End While

                    Catch ex As Exception
                        Throw ex

                    Finally
                        If Not (reverseLine Is Nothing) Then reverseLine.Dispose()
                    End Try

                Catch ex As Exception
                    Throw ex

                Finally
                    If Not (l Is Nothing) Then l.Dispose()
                    If Not (breakLine Is Nothing) Then l.Dispose()

                    ' The offset curves were never added to the database, so they are freed here
                    ' instead of by the transaction.
                    If breakLineCollection.Count > 0 Then
                        'Erase the "temp" break lines
                        For Each obj As DBObject In breakLineCollection
                            obj.Dispose()
                        Next
                    End If
                End Try

                ' This transaction is nested inside the one in DrawChevrons, so what it adds
                ' persists only if that outer transaction commits.
                tr.Commit()

            End Using

            ' Points run from the DivergeMergePoint end toward BreakingLinePoint in sampling
            ' order; DrawChevrons joins them in this order into the path polyline.
            Return pts

        Catch ex As Exception
            ' Every failure inside, including a missing offset line, collapses into Nothing, which
            ' DrawChevrons reports as a breakline error.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Walks an apex along the path polyline from its point nearest DivergeMergePoint toward its
    ''' end, one DistanceBetweenChevrons step at a time. At each apex it takes a short perpendicular
    ''' from a 0.01 offset of the path, rotates it by 45 and 135 degrees to get two diagonals, and
    ''' intersects the diagonal chosen for each side with that side; the two hits plus the apex form
    ''' one chevron. The choice is made on the first pass and reused, so every chevron leans the
    ''' same way. Returns the ids of appended chevrons.
    ''' </summary>
    Private Function CreateChevs(ByVal breakLine As Polyline2d) As ObjectIdCollection

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim ids As New ObjectIdCollection

        Try
            Using tr As Transaction = db.TransactionManager.StartTransaction

                Dim isComplete As Boolean = False
                Dim disy As Double = 0.0

                ' The apex starts at the path point nearest DivergeMergePoint; the round trip
                ' through GetDistAtPoint and GetPointAtDist keeps it exactly on the path.
                Dim divmerge As Point3d = breakLine.GetClosestPointTo(DivergeMergePoint, False)
                Dim breakLineEnd As Point3d = breakLine.EndPoint
                Dim offset As Curve = Nothing

                Dim breakLinePoint As Point3d = breakLine.GetPointAtDist _
                        (breakLine.GetDistAtPoint(divmerge))

                ' "+" means the side's own distance increases from its merge end toward its
                ' BreakingLinePoint end; the first-pass comparison uses this to measure positions
                ' in that direction whichever way the side was drawn.
                Dim side1Direction As String = GetDirection _
                        (Side1, Side1.GetClosestPointTo(DivergeMergePoint, False),
                         Side1.GetClosestPointTo(BreakingLinePoint, False))

                Dim side2Direction As String = GetDirection _
                        (Side2, Side2.GetClosestPointTo(DivergeMergePoint, False),
                         Side2.GetClosestPointTo(BreakingLinePoint, False))

                ' Fixed to "+" here, so apexes advance toward increasing distance on the path and
                ' the run ends at its EndPoint.
                Dim breakLineDirection As String = "+"

                Dim bt As BlockTable = tr.GetObject(db.BlockTableId,
                                                    OpenMode.ForWrite)
                Dim btr As BlockTableRecord = tr.GetObject(
                                                    bt(BlockTableRecord.ModelSpace),
                                                    OpenMode.ForWrite)

                'Get break line offsets
                Dim breakLineOffsets As DBObjectCollection = breakLine.GetOffsetCurves(0.01)
                ' Only the first offset curve is kept in offset; like the rest of breakLineOffsets
                ' it stays in memory and is disposed in the Finally block.
                offset = breakLineOffsets(0)

                If DistanceBetweenChevrons <> 0 Then
                    disy = DistanceBetweenChevrons
                End If

                'Attach xdata
                If Not (XData Is Nothing) Then
                    ' Done once per run, before any chevron is given _xData.
                    Dim xDataHelper As New XData()
                    xDataHelper.AddRegAppTableRecord(tr, doc)
                End If

                If breakLineDirection = "-" Then
                    disy *= -1
                End If

                Dim cnt As Integer = 0
                ' measurement and offsetDist do double duty: both are 0 until the first pass, then
                ' hold 45 or 135 to record which diagonal, newChevLineOne or newChevLineTwo, Side1
                ' and Side2 respectively use from then on.
                Dim offsetDist As Double = 0.0
                Dim measurement As Double = 0.0

                Dim newChevLineOne As Line = Nothing
                Dim newChevLineTwo As Line = Nothing
                Dim newCheveron As Polyline2d = Nothing

                Try

                    'Collection of interecting points
                    While isComplete = False
                        Dim sidePts As New Point3dCollection
                        Dim side1Point As New Point3d
                        Dim side2Point As New Point3d

                        'Point on offset line
                        Dim clossetcmp As Point3d = offset.GetClosestPointTo(breakLinePoint, False)
                        Dim addbool As Boolean = False

                        'Add rotated line
                        newChevLineOne = RotateLine(breakLinePoint, clossetcmp, PI / 4)
                        newChevLineTwo = RotateLine(breakLinePoint, clossetcmp, PI - (PI / 4))

                        newChevLineOne.Extend(1)
                        newChevLineTwo.Extend(1)


                        ' Runs only on the first pass, because both values become nonzero once a
                        ' choice is made.
                        If measurement = 0.0 Or offsetDist = 0.0 Then
                            'On the first run find out what angle to turn
                            Dim s1oneInter As Point3d = GetIntersectPoint(Side1, newChevLineOne)
                            Dim s2oneInter As Point3d = GetIntersectPoint(Side2, newChevLineOne)

                            Dim s1twoInter As Point3d = GetIntersectPoint(Side1, newChevLineTwo)
                            Dim s2twoInter As Point3d = GetIntersectPoint(Side2, newChevLineTwo)

                            Dim s1oneIntersect As Double = 0.0
                            Dim s2oneIntersect As Double = 0.0
                            Dim s1twoIntersect As Double = 0.0
                            Dim s2twoIntersect As Double = 0.0

                            ' Signed distance along Side1 from its point nearest DivergeMergePoint
                            ' to each diagonal's hit, positive toward BreakingLinePoint. Example:
                            ' Side1 drawn from the far end (direction "-") with the merge point at
                            ' distance 200 and hits at 150 and 170 gives 50 for line one and 30
                            ' for line two, so Diverge picks line one (45) and Merge picks line
                            ' two (135).
                            If side1Direction = "-" Then
                                s1oneIntersect = Side1.GetDistAtPoint(Side1.GetClosestPointTo(DivergeMergePoint, False)) - Side1.GetDistAtPoint(Side1.GetClosestPointTo(s1oneInter, False))
                                s1twoIntersect = Side1.GetDistAtPoint(Side1.GetClosestPointTo(DivergeMergePoint, False)) - Side1.GetDistAtPoint(Side1.GetClosestPointTo(s1twoInter, False))
                            Else
                                s1oneIntersect = Side1.GetDistAtPoint(Side1.GetClosestPointTo(s1oneInter, False)) - Side1.GetDistAtPoint(Side1.GetClosestPointTo(DivergeMergePoint, False))
                                s1twoIntersect = Side1.GetDistAtPoint(Side1.GetClosestPointTo(s1twoInter, False)) - Side1.GetDistAtPoint(Side1.GetClosestPointTo(DivergeMergePoint, False))
                            End If

                            ' Same measurement for Side2 using its own direction, so the two sides
                            ' may be drawn in opposite directions.
                            If side2Direction = "-" Then
                                s2oneIntersect = Side2.GetDistAtPoint(Side2.GetClosestPointTo(DivergeMergePoint, False)) - Side2.GetDistAtPoint(Side2.GetClosestPointTo(s2oneInter, False))
                                s2twoIntersect = Side2.GetDistAtPoint(Side2.GetClosestPointTo(DivergeMergePoint, False)) - Side2.GetDistAtPoint(Side2.GetClosestPointTo(s2twoInter, False))
                            Else
                                s2oneIntersect = Side2.GetDistAtPoint(Side2.GetClosestPointTo(s2oneInter, False)) - Side2.GetDistAtPoint(Side2.GetClosestPointTo(DivergeMergePoint, False))
                                s2twoIntersect = Side2.GetDistAtPoint(Side2.GetClosestPointTo(s2twoInter, False)) - Side2.GetDistAtPoint(Side2.GetClosestPointTo(DivergeMergePoint, False))
                            End If

                            ' Each side chooses independently, so the two arms of a chevron can
                            ' come from different diagonals.
                            If Me._type = ChevronType.Diverge Then

                                If s1oneIntersect > s1twoIntersect Then
                                    'Use line1
                                    measurement = 45
                                Else
                                    'Use line2
                                    measurement = 135
                                End If

                                If s2oneIntersect > s2twoIntersect Then
                                    'Use line1
                                    offsetDist = 45
                                Else
                                    'Use line2
                                    offsetDist = 135
                                End If

                            ElseIf Me._type = ChevronType.Merge Then


                                If s1oneIntersect < s1twoIntersect Then
                                    'Use line1
                                    measurement = 45
                                Else
                                    'Use line2
                                    measurement = 135
                                End If

                                If s2oneIntersect < s2twoIntersect Then
                                    'Use line1
                                    offsetDist = 45
                                Else
                                    'Use line2
                                    offsetDist = 135
                                End If

                            End If

                        End If


                        Dim s1ptCol As Point3dCollection = Nothing
                        Dim s2ptCol As Point3dCollection = Nothing

                        ' Chosen diagonal for each side; GetIntersectPoints extends the diagonal
                        ' but not the side, so a side that ends before reaching the diagonal
                        ' yields no point.
                        If measurement = 45 Then
                            s1ptCol = GetIntersectPoints(Side1, newChevLineOne)
                        Else
                            s1ptCol = GetIntersectPoints(Side1, newChevLineTwo)
                        End If

                        If offsetDist = 45 Then
                            s2ptCol = GetIntersectPoints(Side2, newChevLineOne)
                        Else
                            s2ptCol = GetIntersectPoints(Side2, newChevLineTwo)
                        End If

                        ' A missing hit on either side sets addbool, which skips this apex's
                        ' chevron; the run still moves on to the next apex, ending through the
                        ' isComplete tests here or the step check further down.
                        If s1ptCol.Count > 0 Then
                            side1Point = s1ptCol(0)
                        Else
                            'Validate if breaklinePoint is behind end of pline.
                            If breakLineDirection = "+" Then
                                'If breakLinePoint is behind breakline end,
                                'then we are done drawing chevrons
                                If breakLine.GetDistAtPoint(breakLinePoint) <=
                                    breakLine.GetDistAtPoint(breakLine.EndPoint) Then
                                    'Stop drawing once we hit breakline point.
                                Else
                                    isComplete = True
                                End If
                            Else
                                If breakLine.GetDistAtPoint(breakLinePoint) >=
                                    breakLine.GetDistAtPoint(breakLine.EndPoint) Then
                                    'Stop drawing once we hit breakline point.
                                Else
                                    isComplete = True
                                End If
                            End If
                            addbool = True
                        End If

                        If s2ptCol.Count > 0 Then
                            side2Point = s2ptCol(0)
                        Else
                            'Validate if breaklinePoint is behind end of pline.
                            If breakLineDirection = "+" Then
                                'If breakLinePoint is behind breakline end,
                                'then we are done drawing chevrons
                                If breakLine.GetDistAtPoint(breakLinePoint) <=
                                    breakLine.GetDistAtPoint(breakLine.EndPoint) Then
                                    'Stop drawing once we hit breakline point.
                                Else
                                    isComplete = True
                                End If
                            Else
                                If breakLine.GetDistAtPoint(breakLinePoint) >=
                                    breakLine.GetDistAtPoint(breakLine.EndPoint) Then
                                    'Stop drawing once we hit breakline point.
                                Else
                                    isComplete = True
                                End If
                            End If
                            addbool = True
                        End If

                        ' A chevron is drawn only when both sides were hit on this pass.
                        If addbool = False Then

                            If isComplete = False Then

                                'Add 3 points to form the chev
                                sidePts.Add(side1Point)
                                sidePts.Add(breakLinePoint)
                                sidePts.Add(side2Point)

                                ' Vertex order is Side1 hit, apex, Side2 hit, giving an open V
                                ' with its apex on the path.
                                newCheveron = New Polyline2d(Poly2dType.SimplePoly, sidePts, 0.0, False, 0.0, 0.0, Nothing)

                                'Only add marking to document if the requirements are met.
                                If newCheveron.Length >= _tolerance Then
                                    'If XData is assigned set the polyline
                                    If Not (_xData Is Nothing) Then
                                        newCheveron.XData = _xData
                                    End If

                                    'Set the pavement marking layer.
                                    If Not _pavementMarking.PavementPayItem.Attributes.Layer = Nothing Then
                                        Dim layerTbl As LayerTable = tr.GetObject(
                                            doc.Database.LayerTableId, OpenMode.ForRead)


                                        ' The layer is applied only when its name is non-empty (a
                                        ' string compared with Nothing in Visual Basic also
                                        ' matches an empty string) and already exists in the
                                        ' drawing's layer table; otherwise the chevron keeps the
                                        ' layer it gets by default.
                                        If layerTbl.Has(_pavementMarking.PavementPayItem.Attributes.Layer) Then
                                            newCheveron.Layer = _pavementMarking.PavementPayItem.Attributes.Layer
                                        End If
                                    End If

                                    ' Color index 256 with ByLayer, plus ByLayer lineweight and
                                    ' linetype, make the chevron's appearance follow its layer.
                                    newCheveron.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                    newCheveron.LineWeight = LineWeight.ByLayer
                                    newCheveron.Linetype = "ByLayer"

                                    ' Appending gives the block table record ownership and
                                    ' AddNewlyCreatedDBObject ties the object to this transaction,
                                    ' so it is committed or rolled back with it; the id is
                                    ' collected for grouping.
                                    ids.Add(btr.AppendEntity(newCheveron))
                                    tr.AddNewlyCreatedDBObject(newCheveron, True)
                                End If

                                newCheveron.Dispose()
                            End If
                        End If

                        ' Next apex distance along the path. Example: path 120 long, spacing 30,
                        ' starting at distance 0: apexes at 0, 30, 60, 90 and 120, then 150
                        ' exceeds the end and the run stops.
                        Dim nextpt As Double = breakLine.GetDistAtPoint(breakLinePoint) + disy

                        If breakLineDirection = "+" Then

                            If nextpt <= breakLine.GetDistAtPoint(breakLineEnd) Then
                                breakLinePoint = breakLine.GetPointAtDist(nextpt)
                            Else
                                isComplete = True
                            End If

                        Else

                            If nextpt >= breakLine.GetDistAtPoint(breakLineEnd) Then
                                breakLinePoint = breakLine.GetPointAtDist(nextpt)
                            Else
                                isComplete = True
                            End If

                        End If

                        ' The diagonals are rebuilt on every pass, so each pair is disposed before
                        ' the next.
                        newChevLineOne.Dispose()
                        newChevLineTwo.Dispose()

                        cnt = cnt + 1
                    End While

                Catch ex As Exception
                    Throw ex
                Finally
                    If Not (newChevLineOne Is Nothing) Then newChevLineOne.Dispose()
                    If Not (newChevLineTwo Is Nothing) Then newChevLineTwo.Dispose()

                    If Not (newCheveron Is Nothing) Then newCheveron.Dispose()

                    If Not (offset Is Nothing) Then offset.Dispose()
                    ' The offset curves never entered the database, so they are disposed here
                    ' rather than by the transaction.
                    If breakLineOffsets.Count > 0 Then
                        'Erase the "temp" break lines
                        For Each obj As DBObject In breakLineOffsets
                            obj.Dispose()
                        Next
                    End If
                End Try

                ' Nested inside DrawChevrons' transaction, so the appended chevrons become
                ' permanent only when that outer one also commits.
                tr.Commit()
            End Using

            Return ids

        Catch ex As Exception
            ' Rethrown so DrawChevrons reports the failure and drops the whole run.
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Creates a selectable group holding the new chevrons under the first free name among
    ''' UnnamedStriping, UnnamedStriping1, UnnamedStriping2 and so on. Its transaction is nested in
    ''' DrawChevrons' one; when no free name is found it is disposed without committing, so no group
    ''' is made while the chevrons themselves remain.
    ''' </summary>
    Private Sub Group(ByVal doc As Document, ByVal ids As ObjectIdCollection)
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Dim groupName As String = "UnnamedStriping"
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim groupDict As DBDictionary = tr.GetObject(db.GroupDictionaryId,
                                                         OpenMode.ForRead)
            'Try to find a group name that doesn't already exist
            Dim index As Integer = 0
            Dim isValidName As Boolean = False
            ' Tries at most 100 names: the base name and suffixes 1 to 99. If all are taken, index
            ' reaches 100 after UnnamedStriping99 fails and the loop exits before
            ' UnnamedStriping100 is checked.
            Do
                Try
                    If groupDict.Contains(groupName) Then
                        ed.WriteMessage(vbCrLf + "Group name already exists, trying different name..." + vbCrLf)
                        index = index + 1
                        groupName = "UnnamedStriping" & index
                        isValidName = False
                    Else
                        ed.WriteMessage(vbCrLf + "Created group with name: " + groupName + vbCrLf)
                        isValidName = True
                        Exit Do
                    End If
                    If index >= 100 Then
                        ed.WriteMessage(vbCrLf + _
                            "Could not find a suitable group name, " & _
                            "you will have to manually create the group." + vbCrLf)
                        isValidName = False
                        Exit Do
                    End If
                Catch ex As Exception
                    ed.WriteMessage(vbCrLf + "Invalid group name, trying different name..." + vbCrLf)
                    isValidName = False
                End Try
            Loop While Not isValidName
            If isValidName Then
                ' The text passed here is the group's description; its name is the dictionary key
                ' given to SetAt.
                Dim newGroup As New Group("Striping group with no name.", True)
                ' The dictionary was opened for read to test names; it has to be writable before
                ' SetAt adds the entry.
                groupDict.UpgradeOpen()
                Dim groupId As ObjectId = groupDict.SetAt(groupName, newGroup)
                tr.AddNewlyCreatedDBObject(newGroup, True)

                'Open the current space.
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId,
                                                    OpenMode.ForRead)
                Dim btr As BlockTableRecord =
                    tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)

                'Add the objects to the group.
                newGroup.InsertAt(0, ids)
                ' Commits only the group; the outer transaction in DrawChevrons still has to
                ' commit.
                tr.Commit()
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Builds a new in-memory Polyline from the selected curves, stores it in Side1 or Side2 and
    ''' returns it. Each curve adds two vertices, its start (carrying the bulge from
    ''' Pline.BulgeFromCurve) and its end (bulge 0), flattened to the XY plane. Curves are joined in
    ''' enumeration order, so they must be picked in sequence and drawn consistently; two lines A to
    ''' B and B to C give vertices A, B, B, C. Any failure, such as a selected object that is not a
    ''' Curve, returns Nothing and leaves the side unchanged.
    ''' </summary>
    Public Function CreateSideFromSelectionSet(ByVal civilTran As Transaction,
                                        ByVal civilEd As Editor,
                                        ByVal isSide1 As Boolean) As Curve

        Dim split As Curve = Nothing
        Dim trimmedPl As New Polyline()
        ' A default Plane is the world XY plane, so Convert2d keeps X and Y and drops Z.
        Dim plnOrigin As New Plane()

        Try

            If isSide1 Then

                For Each sObj As SelectedObject In _side1SelectionSet
                    Dim civCrv As Curve = CType(civilTran.GetObject(
                                                sObj.ObjectId,
                                                OpenMode.ForRead), Curve)

                    trimmedPl.AddVertexAt(trimmedPl.NumberOfVertices,
                                      civCrv.StartPoint.Convert2d(plnOrigin),
                                      Pline.BulgeFromCurve(civCrv, False), 0.0, 0.0)

                    ' Bulge 0 on the end vertex keeps the joining segment to the next curve's
                    ' start straight.
                    trimmedPl.AddVertexAt(trimmedPl.NumberOfVertices,
                                      civCrv.EndPoint.Convert2d(plnOrigin),
                                      0.0, 0.0, 0.0)
                Next

                _side1 = trimmedPl

            Else

                For Each sObj As SelectedObject In _side2SelectionSet
                    Dim civCrv As Curve = CType(civilTran.GetObject(
                                                sObj.ObjectId,
                                                OpenMode.ForRead), Curve)

                    trimmedPl.AddVertexAt(trimmedPl.NumberOfVertices,
                                      civCrv.StartPoint.Convert2d(plnOrigin),
                                      Pline.BulgeFromCurve(civCrv, False), 0.0, 0.0)

                    trimmedPl.AddVertexAt(trimmedPl.NumberOfVertices,
                                      civCrv.EndPoint.Convert2d(plnOrigin),
                                      0.0, 0.0, 0.0)
                Next

                _side2 = trimmedPl

            End If

            Return trimmedPl

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    Public Function ValidateSelectionSet(ByVal civilTran As Transaction,
                                         ByVal selection As SelectionSet) As Boolean

        Dim rtnBool As Boolean = False
        Dim crvList As New List(Of Curve)

        For Each sObj As SelectedObject In selection
            If Not IsDBNull(sObj) Then
                Dim civCrv As Curve = CType(civilTran.GetObject(sObj.ObjectId,
                                                 OpenMode.ForRead), Curve)

            End If

        Next

        Return rtnBool

    End Function

    ''' <summary>
    ''' Prompts for one entity with message on a new line and opens it for read in civilTran, so the
    ''' returned object is valid only while that transaction is open; Nothing comes back on cancel
    ''' or any other non-OK status.
    ''' </summary>
    Public Function GetEntity(ByVal civilTran As Transaction,
                                 ByVal civilEd As Editor,
                                 ByVal message As String) As DBObject

        Dim civObj As DBObject = Nothing
        Dim opt As New PromptEntityOptions(vbCrLf + message)

        Dim result As PromptEntityResult = civilEd.GetEntity(opt)

        If result.Status = PromptStatus.OK Then
            civObj = civilTran.GetObject(result.ObjectId, OpenMode.ForRead)
        End If

        Return civObj

    End Function

    ''' <summary>
    ''' Reports whether Side1 and Side2 actually cross, without extending either (OnBothOperands),
    ''' writing each crossing to debug output; the transaction only reads and is never committed.
    ''' </summary>
    Public Function TestIntersect() As Boolean

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim isTrue As Boolean = False

        Using tr As Transaction = db.TransactionManager.StartTransaction

            Dim pts As New Point3dCollection
            Dim z As New Plane(ed.CurrentUserCoordinateSystem.CoordinateSystem3d.Origin, ed.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis)
            Dim intPtrZero1 As IntPtr = IntPtr.Zero
            Dim intPtrZero2 As IntPtr = IntPtr.Zero

            _side1.IntersectWith(_side2, Intersect.OnBothOperands, pts, intPtrZero1, intPtrZero2)
            Dim count As Integer = 1

            For Each ppt In pts

                Dim pnt As Point3d

                If ppt Is Nothing Then
                    Dim emptyPoint As New Point3d
                    pnt = emptyPoint
                Else
                    pnt = CType(ppt, Point3d)
                End If

                Debug.WriteLine(String.Format(vbCrLf & _
                    "Point number {0}: ({1},{2},{3})", _
                Me.IsDiverge, pnt.X, pnt.Y, pnt.Z))
                count += 1
            Next

            ' Any crossing counts; an empty collection gives False.
            If pts.Count > 0 Then
                isTrue = True
            End If

        End Using

        Return isTrue
    End Function


    ''' <summary>
    ''' Like GetIntersectPoint but extends both curves, so it can return a crossing beyond either
    ''' curve's ends; the default Point3d is returned when there is none.
    ''' </summary>
    Private Function GetIntersectPointExtendBoth(ByVal ent1 As Curve, ByVal ent2 As Curve) As Point3d

        Dim ptCollection As New Point3dCollection
        Dim intPtrZero1 As IntPtr = IntPtr.Zero
        Dim intPtrZero2 As IntPtr = IntPtr.Zero

        Dim intPt1 As New Point3d

        ent1.IntersectWith(ent2, Intersect.ExtendBoth, ptCollection,
                        intPtrZero1, intPtrZero2)

        If Not (ptCollection Is Nothing) Then
            If ptCollection.Count > 0 Then
                intPt1 = ptCollection(0)
            End If
        End If

        Return intPt1
    End Function

    ''' <summary>
    ''' This passes OnBothOperands, so only crossings lying on both curves as drawn are returned;
    ''' the collection is empty when there are none.
    ''' </summary>
    Private Function GetIntersectPointsExtendBoth(ByVal ent1 As Entity, ByVal ent2 As Entity) As Point3dCollection

        Dim ptCollection As New Point3dCollection
        Dim intPtrZero1 As IntPtr = IntPtr.Zero
        Dim intPtrZero2 As IntPtr = IntPtr.Zero

        ent1.IntersectWith(ent2, Intersect.OnBothOperands, ptCollection,
                        intPtrZero1, intPtrZero2)

        Return ptCollection

    End Function


    ''' <summary>
    ''' Variant that takes the sides, target block table record, transaction, document and walking
    ''' direction from the caller instead of from properties. The perpendicular comes from a 10-unit
    ''' offset, and sides are measured from intersectionPoint. On the first pass the chosen hits are
    ''' used directly; on later passes the run stops at the first apex where a chosen diagonal
    ''' misses a side instead of skipping it. btr must already be open for write, and nothing is
    ''' committed here.
    ''' </summary>
    Private Function CreateChevs(ByVal firstSide As Curve, ByVal secondSide As Curve, ByRef breakLine As Polyline2d,
                                 ByVal startPoint As Point3d, ByVal intersectionPoint As Point3d,
                                 ByVal btr As BlockTableRecord, ByVal civilDoc As Document,
                                 ByVal civilTran As Transaction, ByVal direction As String) As ObjectIdCollection

        'Create collection to store entity ids
        Dim ids As New ObjectIdCollection
        Dim isComplete As Boolean = False

        Dim distance As Double = 0.0

        Dim breakLineEnd As Point3d = breakLine.EndPoint
        ' First offset curve 10 units away, used only to orient the perpendicular at each apex.
        Dim reveresOffset As Curve = breakLine.GetOffsetCurves(10)(0)

        Dim breakLinePoint As Point3d = breakLine.GetPointAtDist _
                    (breakLine.GetDistAtPoint(startPoint))

        Dim side1Direction As String = GetDirection _
                    (firstSide, intersectionPoint, firstSide.GetClosestPointTo(startPoint, False))

        Dim side2Direction As String = GetDirection _
               (secondSide, intersectionPoint, secondSide.GetClosestPointTo(startPoint, False))

        ' Comparing a Double with Nothing compares it with 0, so this copies any nonzero spacing.
        If DistanceBetweenChevrons <> Nothing Then
            distance = DistanceBetweenChevrons
        End If

        'Attach xdata
        If Not (XData Is Nothing) Then
            Dim xDataHelper As New XData()
            xDataHelper.AddRegAppTableRecord(civilTran, civilDoc)
        End If

        ' A "-" direction walks the apex toward smaller distances on breakLine, and the stop test
        ' below is mirrored to match.
        If direction = "-" Then
            distance *= -1
        End If

        Dim cnt As Integer = 0
        Dim offsetDist As Double = 0.0
        Dim measurement As Double = 0.0

        While isComplete = False
            ' Prints the pass number to the command line on each pass.
            civilDoc.Editor.WriteMessage("" & vbCrLf & "Chev #: {0}", cnt)

            Dim sidePts As New Point3dCollection
            Dim side1Point As New Point3d
            Dim side2Point As New Point3d

            'Point on offset line
            Dim clossetcmp As Point3d = reveresOffset.GetClosestPointTo(breakLinePoint, False)

            'Add rotated line
            Dim newChevLineOne As Line = RotateLine(breakLinePoint, clossetcmp, PI / 4)
            Dim newChevLineTwo As Line = RotateLine(breakLinePoint, clossetcmp, PI - (PI / 4))


            ' First pass: the hits found while choosing the diagonals are used directly as this
            ' chevron's side points.
            If offsetDist = 0.0 Or measurement = 0.0 Then
                'On the first run find out what angle to turn
                Dim s1oneInter As Point3d = GetIntersectPoint(firstSide, newChevLineOne)
                Dim s2oneInter As Point3d = GetIntersectPoint(secondSide, newChevLineOne)

                Dim s1twoInter As Point3d = GetIntersectPoint(firstSide, newChevLineTwo)
                Dim s2twoInter As Point3d = GetIntersectPoint(secondSide, newChevLineTwo)

                Dim s1oneIntersect As Double = 0.0
                Dim s2oneIntersect As Double = 0.0
                Dim s1twoIntersect As Double = 0.0
                Dim s2twoIntersect As Double = 0.0

                If side1Direction = "-" Then
                    ' Distances are measured from intersectionPoint itself, not from a closest
                    ' point, so GetDistAtPoint needs intersectionPoint to lie on each side.
                    s1oneIntersect = firstSide.GetDistAtPoint(intersectionPoint) - firstSide.GetDistAtPoint(s1oneInter)
                    s1twoIntersect = firstSide.GetDistAtPoint(intersectionPoint) - firstSide.GetDistAtPoint(s1twoInter)
                Else
                    s1oneIntersect = firstSide.GetDistAtPoint(s1oneInter) - firstSide.GetDistAtPoint(intersectionPoint)
                    s1twoIntersect = firstSide.GetDistAtPoint(s1twoInter) - firstSide.GetDistAtPoint(intersectionPoint)
                End If

                If side2Direction = "-" Then
                    s2oneIntersect = secondSide.GetDistAtPoint(intersectionPoint) - secondSide.GetDistAtPoint(s2oneInter)
                    s2twoIntersect = secondSide.GetDistAtPoint(intersectionPoint) - secondSide.GetDistAtPoint(s2twoInter)
                Else
                    s2oneIntersect = secondSide.GetDistAtPoint(s2oneInter) - secondSide.GetDistAtPoint(intersectionPoint)
                    s2twoIntersect = secondSide.GetDistAtPoint(s2twoInter) - secondSide.GetDistAtPoint(intersectionPoint)
                End If

                ' Same rule as in the other overload: Diverge keeps the diagonal whose hit is
                ' farther from intersectionPoint in the side's forward direction, Merge the
                ' nearer, chosen per side.
                If _type = ChevronType.Diverge Then

                    If s1oneIntersect > s1twoIntersect Then
                        'Use line1
                        side1Point = s1oneInter
                        measurement = 45
                    Else
                        'Use line2
                        side1Point = s1twoInter
                        measurement = 135
                    End If

                    If s2oneIntersect > s2twoIntersect Then
                        'Use line1
                        side2Point = s2oneInter
                        offsetDist = 45
                    Else
                        'Use line2
                        side2Point = s2twoInter
                        offsetDist = 135
                    End If

                ElseIf _type = ChevronType.Merge Then


                    If s1oneIntersect < s1twoIntersect Then
                        'Use line1
                        side1Point = s1oneInter
                        measurement = 45
                    Else
                        'Use line2
                        side1Point = s1twoInter
                        measurement = 135
                    End If

                    If s2oneIntersect < s2twoIntersect Then
                        'Use line1
                        side2Point = s2oneInter
                        offsetDist = 45
                    Else
                        'Use line2
                        side2Point = s2twoInter
                        offsetDist = 135
                    End If

                End If

            Else

                Dim side1Points As Point3dCollection = Nothing
                Dim side2Points As Point3dCollection = Nothing

                If measurement = 45 Then
                    side1Points = GetIntersectPoints(firstSide, newChevLineOne)
                Else
                    side1Points = GetIntersectPoints(firstSide, newChevLineTwo)
                End If

                If offsetDist = 45 Then
                    side2Points = GetIntersectPoints(secondSide, newChevLineOne)
                Else
                    side2Points = GetIntersectPoints(secondSide, newChevLineTwo)
                End If

                ' On later passes a miss on either side ends the whole run instead of skipping
                ' this apex.
                If side1Points.Count > 0 Then
                    side1Point = side1Points(0)
                Else
                    isComplete = True
                End If

                If side2Points.Count > 0 Then
                    side2Point = side2Points(0)
                Else
                    isComplete = True
                End If

            End If

            If isComplete = False Then

                'Add 3 points to form the chev
                sidePts.Add(side1Point)
                sidePts.Add(breakLinePoint)
                sidePts.Add(side2Point)

                ' Same open V as the other overload: Side1 hit, apex, Side2 hit.
                Dim newCheveron As New Polyline2d(Poly2dType.SimplePoly, sidePts, 0.0, False, 0.0, 0.0, Nothing)

                'Only add marking to document if the requirements are met.
                If newCheveron.Length >= _tolerance Then
                    'If XData is assigned set the polyline
                    If Not (_xData Is Nothing) Then
                        newCheveron.XData = _xData
                    End If

                    'Set the pavement marking layer.
                    If Not _pavementMarking.PavementPayItem.Attributes.Layer = Nothing Then
                        Dim layerTbl As LayerTable = civilTran.GetObject(
                            civilDoc.Database.LayerTableId, OpenMode.ForRead)


                        If layerTbl.Has(_pavementMarking.PavementPayItem.Attributes.Layer) Then
                            newCheveron.Layer = _pavementMarking.PavementPayItem.Attributes.Layer
                        End If
                    End If

                    ' Color, lineweight and linetype are left as they are here; the new chevron is
                    ' owned by the caller's block table record and tied to the caller's
                    ' transaction.
                    ids.Add(btr.AppendEntity(newCheveron))
                    civilTran.AddNewlyCreatedDBObject(newCheveron, True)
                End If

                newCheveron.Dispose()

                ' Next apex distance; the test that follows ends the run once it passes
                ' breakLineEnd's distance in the walking direction.
                Dim nextpt As Double = breakLine.GetDistAtPoint(breakLinePoint) + distance

                If direction = "+" Then

                    If nextpt <= breakLine.GetDistAtPoint(breakLineEnd) Then
                        breakLinePoint = breakLine.GetPointAtDist(nextpt)
                    Else
                        isComplete = True
                    End If

                Else

                    If nextpt >= breakLine.GetDistAtPoint(breakLineEnd) Then
                        breakLinePoint = breakLine.GetPointAtDist(nextpt)
                    Else
                        isComplete = True
                    End If

                End If
            End If

            newChevLineOne.Dispose()
            newChevLineTwo.Dispose()

            cnt = cnt + 1
        End While

        ' Holds ids of appended chevrons only; chevrons shorter than Tolerance are not included.
        Return ids

    End Function


End Class
