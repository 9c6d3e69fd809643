' Lets the user pick a point while the cursor is tracked against a curve, and returns the closest
' point on that curve. Both pick methods attach a PointMonitor handler before prompting and detach
' it in Finally, so each handler runs only during its prompt. Handlers and pick methods share
' state through the fields: the curve to track, the latest closest point and the last cursor
' position. GetOffset reads the curve but never sets it, so CurveEntity or GetPointOnCurve must
' supply it first; otherwise its handler exits early and the result stays at the origin or at an
' earlier value.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.Civil.DatabaseServices
Public Class PointMonitorEventHandlers


    ''' <summary>
    ''' The curve the handlers measure against; set by GetPointOnCurve or through CurveEntity.
    ''' </summary>
    Private _curveEntity As Curve = Nothing
    ''' <summary>
    ''' Latest closest point on the curve. Both handlers and GetPointOnCurve write it, and each pick
    ''' reads it back as its result.
    ''' </summary>
    Private _pointOnCurve As Point3d = New Point3d
    ''' <summary>
    ''' Cursor position seen by the offset handler on its previous update, used to skip updates
    ''' while the cursor stays put.
    ''' </summary>
    Private _lastCursorPoint As Point3d = New Point3d

    Property CurveEntity() As Curve
        Get
            Return _curveEntity
        End Get
        Set(ByVal value As Curve)
            _curveEntity = value
        End Set
    End Property

    Public Property PointOnCurve() As Point3d
        Get
            Return _pointOnCurve
        End Get
        Set(ByVal value As Point3d)
            _pointOnCurve = value
        End Set
    End Property

    Public Property LastCursorPoint() As Point3d
        Get
            Return _lastCursorPoint
        End Get
        Set(ByVal value As Point3d)
            _lastCursorPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Allows the user to pick a point on a curve and returns the Point3d.
    ''' </summary>
    ''' <param name="curveEntity">The curve entity on which you want the user to pick a point.</param>
    ''' <returns>Returns the Point3d of the user selected point.</returns>
    Public Function GetPointOnCurve(ByVal curveEntity As Curve) As Point3d

        ' Stays at the origin when the curve is Nothing or the prompt is not accepted.
        Dim selectedPoint As Point3d
        If Not curveEntity Is Nothing Then
            _curveEntity = curveEntity
            'Assign current database and editor...
            Dim currentEditor As Editor = Application.DocumentManager.MdiActiveDocument.Editor
            Dim currentDatabase As Database = currentEditor.Document.Database
            Try
                Using currentDatabase.TransactionManager.StartTransaction()
                    ' Attached before GetPoint so the red guide line and marker follow the cursor
                    ' while the user is prompted.
                    AddHandler currentEditor.PointMonitor, AddressOf SelectPointOnCurve_PointMonitor
                    Dim getPointResult As PromptPointResult = currentEditor.GetPoint(vbCrLf & "Select a point: ")
                    currentEditor.WriteMessage(vbCrLf)
                    ' GetPoint returns UCS coordinates, so the point is transformed to world
                    ' coordinates to match the curve. False means the curve is not extended to
                    ' find a closer point.
                    _pointOnCurve = curveEntity.GetClosestPointTo(getPointResult.Value.TransformBy(currentEditor.CurrentUserCoordinateSystem), False)
                    ' Cancel or any other non-OK status yields the origin instead of the computed
                    ' point.
                    If getPointResult.Status <> PromptStatus.OK Then
                        selectedPoint = New Point3d
                    Else
                        selectedPoint = _pointOnCurve
                    End If
                End Using
            Catch ex As Exception
                Throw ex
            Finally
                ' Detaching in Finally keeps the handler off the editor after an error or cancel.
                RemoveHandler currentEditor.PointMonitor, AddressOf SelectPointOnCurve_PointMonitor
            End Try
        End If
        Return selectedPoint

    End Function

    Public Function GetOffset() As Point3d
        Dim _point As Point3d
        Dim currentEditor As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        ' The current object snap mode is saved so it can be restored after the pick.
        Dim osModeOriginal = Application.GetSystemVariable("OSMODE")
        ' With object snaps off (0), the cursor is not pulled to snap points while the offset
        ' point is chosen.
        Application.SetSystemVariable("OSMODE", 0)
        AddHandler currentEditor.PointMonitor, AddressOf selectOffset_PointMonitor
        Try
            Dim getPointResult As PromptPointResult = currentEditor.GetPoint(vbCrLf & "Select a point: ")
            currentEditor.WriteMessage(vbCrLf)
            If getPointResult.Status <> PromptStatus.OK Then
                _point = New Point3d
            Else
                ' The result is the closest point the handler last computed from the raw cursor,
                ' not the clicked point projected again.
                _point = _pointOnCurve
            End If
        Catch ex As Exception
            Throw ex
        Finally
            RemoveHandler currentEditor.PointMonitor, AddressOf selectOffset_PointMonitor
            ' Restoring here gives back the user's snap settings even when the prompt throws.
            Application.SetSystemVariable("OSMODE", osModeOriginal)
        End Try
        Return _point
    End Function

    ''' <summary>
    ''' Used as the event handler when selecting a point on a curve.
    ''' </summary>
    Private Sub SelectPointOnCurve_PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)
        ' Without a context there is no cursor point or draw context, so nothing is drawn.
        If e.Context Is Nothing Then Exit Sub
        Try
            'Assign current database and editor...
            Dim currentEditor As Editor = Application.DocumentManager.MdiActiveDocument.Editor
            Dim currentDatabase As Database = currentEditor.Document.Database
            Using trans As Transaction = currentDatabase.TransactionManager.StartTransaction()
                ' Only a Civil alignment can give a station and offset, so the label is drawn just
                ' for that case.
                Dim alignmentEntity = TryCast(CurveEntity, Alignment)
                Dim isAlignment As Boolean = False
                If (alignmentEntity IsNot Nothing) Then
                    isAlignment = True
                End If
                Dim pointOutside As Point3d
                Try
                    ' ComputedPoint includes object snap adjustments, unlike RawPoint. If either
                    ' call fails, PointOnCurve keeps its previous value.
                    pointOutside = e.Context.ComputedPoint
                    PointOnCurve = CurveEntity.GetClosestPointTo(pointOutside, False)

                Catch
                End Try

                ' First calculate the viewport scale and set text height
                '   accordingly.
                Dim viewportSize As Point2d = e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(e.Context.RawPoint)
                ' A fixed 10 pixels is converted into drawing units, so the marks keep the same
                ' screen size at any zoom. At 20 pixels per unit, sizeX is 0.5 units.
                Dim sizeX As Double = (10 / viewportSize.X)
                Dim sizeY As Double = (10 / viewportSize.Y)

                Try
                    'Alignment station label...
                    If (isAlignment = True) Then
                        Dim Sta As Double = 0.0, Offset As Double = 0.0
                        'Calculate alignment station and offset for the point...
                        alignmentEntity.StationOffset(pointOutside.X, pointOutside.Y, Sta, Offset)
                        ' The plus sign is a literal in this custom format, which gives station
                        ' notation: a station of 1234.5 shows as 12+34.5.
                        Dim PointText As String = Sta.ToString("00+##.##")
                        Dim station As New DBText
                        station.SetDatabaseDefaults()
                        station.Color = Color.FromColor(System.Drawing.Color.White)
                        ' The label sits about 10 pixels right of and above the cursor and is one
                        ' such step tall.
                        station.Position = pointOutside + New Vector3d(sizeX, sizeY, 0)
                        station.TextString = PointText
                        station.Height = sizeY
                        ' Drawn as transient geometry for this cursor update only; the text is
                        ' never added to the database, so it is disposed right away.
                        e.Context.DrawContext.Geometry.Draw(station)
                        station.Dispose()
                    End If

                    ' Guide line from the cursor point to its closest point on the curve.
                    Dim guideLine As New Line(pointOutside, PointOnCurve)
                    guideLine.Color = Color.FromColor(System.Drawing.Color.Red)

                    e.Context.DrawContext.Geometry.Draw(guideLine)
                    guideLine.Dispose()


                    ' The marker radius is sizeX, about 10 pixels on screen.
                    Dim markerCircle As New Circle(PointOnCurve, Vector3d.ZAxis, sizeX)
                    markerCircle.Color = Color.FromColor(System.Drawing.Color.Red)
                    e.Context.DrawContext.Geometry.Draw(markerCircle)
                    markerCircle.Dispose()
                Catch ex As Exception
                End Try

                ' Committing ends the transaction; nothing in this handler adds to or changes the
                ' database.
                trans.Commit()
            End Using
        Catch nre As NullReferenceException
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub selectOffset_PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)
        'Don't update if the cursor hasn't moved
        If (_lastCursorPoint.DistanceTo(e.Context.RawPoint) < 0.001) Then
            Return
        Else
            _lastCursorPoint = e.Context.RawPoint
        End If

        If _curveEntity Is Nothing Then Exit Sub
        ' RawPoint is used here, so snaps would not affect the offset point even if they were on.
        Dim pointOutside As Point3d = e.Context.RawPoint
        ' This point becomes GetOffset's result when the user accepts the prompt.
        _pointOnCurve = _curveEntity.GetClosestPointTo(pointOutside, False)
    End Sub


End Class
