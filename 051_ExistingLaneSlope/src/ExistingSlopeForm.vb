' Drives a Civil 3D form that samples existing pavement cross slopes along an alignment and saves
' them as a CSV report. On load it fills the surface and alignment lists, captures the active
' document, and seeds default layer names. The station boxes are typed in, or picked in the
' drawing while a point monitor tracks the alignment point nearest the cursor. The Create button
' builds the station list and scans each station for edge-of-pavement and lane-line points. It
' pairs those points into pavement structures, gathers them per station and writes the report
' through a save dialog. Shared fields carry the selected alignment, the tracked point, the
' roadway type and the layer lists between the event handlers.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports System.Text
Imports ExistingLaneSlope.Classes
Imports System.IO

Partial Public Class ExistingSlopeForm


    ''' <summary>
    ''' Shared curve read by selectOffset_PointMonitor; while it is Nothing, that handler leaves
    ''' pointOnCurve alone.
    ''' </summary>
    Public Shared CurveEntity As Autodesk.AutoCAD.DatabaseServices.Curve = Nothing

    ''' <summary>
    ''' Filled from the drawing at load and bound as the alignment combo box's data source.
    ''' </summary>
    Dim alignments As Classes.Alignments = Nothing
    ''' <summary>
    ''' Refreshed from the combo box at load, before each pick and on Create; the point monitor,
    ''' GetPaveStructs and the CSV header all read it.
    ''' </summary>
    Dim selAlignment As Autodesk.Civil.DatabaseServices.Alignment = Nothing

    Dim selSurface As Autodesk.Civil.DatabaseServices.Surface = Nothing
    Dim selStation As String = Nothing

    Dim surfaces As Classes.Surfaces = Nothing

    ''' <summary>
    ''' Written by the point monitor handlers on each cursor move; the station pick handlers read it
    ''' after GetPoint returns.
    ''' </summary>
    Dim pointOnCurve As Point3d = New Point3d()
    ''' <summary>
    ''' Last raw cursor position seen by selectOffset_PointMonitor, used to skip repeat events for a
    ''' cursor that has not moved.
    ''' </summary>
    Dim lastCursorPoint As Point3d = New Point3d()

    ''' <summary>
    ''' Set to "divided" or "undivided" by ButtonCreate_Click from the radio buttons;
    ''' GetPaveStructSides branches on it.
    ''' </summary>
    Dim roadwayType As String = String.Empty

    ''' <summary>
    ''' These three are captured once at load; every later lock, transaction and prompt goes through
    ''' them.
    ''' </summary>
    Dim civilDoc As Document = Nothing
    Dim civilDb As Database = Nothing
    Dim civilEd As Editor = Nothing

    Dim layers As Classes.Layers = Nothing

    ''' <summary>
    ''' Kept in step with the layer text boxes by their TextChanged handlers; Nothing while a box is
    ''' empty, which makes Create stop.
    ''' </summary>
    Dim existEOPLayerList As List(Of String) = Nothing
    Dim existLaneLayerList As List(Of String) = Nothing


    Public Sub New()

        InitializeComponent()

        ' The help button is wired here, while the other controls use Handles clauses.
        AddHandler ButtonHelp.Click, AddressOf ButtonHelp_Click

    End Sub

    ''' <summary>Tells how the window is used.</summary>
    Private Sub ButtonHelp_Click(sender As Object, e As System.EventArgs)
        MessageBox.Show("Pick the surface and the alignment, the beginning and ending stations (typed as 12+50 or picked on " &
                        "the alignment), the sampling increment and the swath offsets left and right, and the layers of the " &
                        "edges of pavement and of the lane lines. Create samples each station and saves the lane slopes as CSV.",
                        "Existing Slope", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Binds the data sources before reading the selection, because SelectedItem and SelectedValue
    ''' only hold the first entry once DataSource is set.
    ''' </summary>
    Private Sub ExistingSlopeForm_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        surfaces = New Classes.Surfaces()
        surfaces.GetSurfaces()
        Me.ComboBoxSurfaces.DataSource = surfaces
        Me.ComboBoxSurfaces.DisplayMember = "Name"

        alignments = New Classes.Alignments()
        alignments.GetAlignments()
        Me.ComboBoxAlignments.DataSource = alignments
        Me.ComboBoxAlignments.DisplayMember = "Name"

        ' Finds the combo box's current alignment and shows its start and end stations; a start of
        ' 1250.5 shows as "12+50.5", which TextChanged then parses back into Tag.
        For Each a As Autodesk.Civil.DatabaseServices.Alignment In ComboBoxAlignments.Items
            If a = CType(ComboBoxAlignments.SelectedItem, Autodesk.AutoCAD.Runtime.DisposableWrapper) Then
                selAlignment = CType(ComboBoxAlignments.SelectedValue, Autodesk.Civil.DatabaseServices.Alignment)
                TextBoxBegStation.Text = a.StartingStation.ToString("00+##.##")
                TextBoxEndStation.Text = a.EndingStation.ToString("00+##.##")
            End If

        Next

        For Each s As Autodesk.Civil.DatabaseServices.Surface In ComboBoxSurfaces.Items
            If s = CType(ComboBoxSurfaces.SelectedItem, Autodesk.AutoCAD.Runtime.DisposableWrapper) Then
                selSurface = CType(ComboBoxSurfaces.SelectedValue, Autodesk.Civil.DatabaseServices.Surface)
            End If
        Next


        ' The form works only on the document active at load time.
        civilDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        civilDb = civilDoc.Database
        civilEd = civilDoc.Editor


        ' Appending fires TextChanged, so existEOPLayerList starts as {"PavtAsph_ep"}; Trim drops
        ' the trailing newline before the split, so no empty entry appears.
        TextBoxEOPLayers.Text &= "PavtAsph_ep" & vbNewLine
        TextBoxLaneLayers.Text &= "LaneLine_ep" & vbNewLine

    End Sub

    Private Sub ButtonSelectBegStation_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectBegStation.Click

        Try
            ' The form is hidden so the user can pick in the drawing; the Finally block shows it
            ' again.
            Me.Hide()

            selAlignment = CType(ComboBoxAlignments.SelectedValue, Autodesk.Civil.DatabaseServices.Alignment)

            If selAlignment IsNot Nothing Then
                ' The monitor must be attached before GetPoint so that pointOnCurve follows the
                ' cursor during the prompt.
                AddHandler civilEd.PointMonitor, New PointMonitorEventHandler(AddressOf civilEditor_PointMonitor)

                Dim getPointResult As PromptPointResult = civilEd.GetPoint(vbNewLine + "Select a point: ")
                civilEd.WriteMessage(vbNewLine)

                If getPointResult.Status = PromptStatus.OK Then
                    civilEd.WriteMessage(String.Format(vbNewLine + "Point: ({0}, {1}, {2}){3}", pointOnCurve.X, pointOnCurve.Y, pointOnCurve.Z, vbNewLine))
                    ' The station comes from pointOnCurve, the alignment point the monitor last
                    ' set, not from the picked point itself; a start station of 1000 and a
                    ' distance of 250 give 1250, shown as "12+50".
                    TextBoxBegStation.Text = String.Format("{0}", ((selAlignment).GetDistAtPoint(pointOnCurve) + selAlignment.StartingStation).ToString("00+##.##"))
                    ' Setting Text already triggered TextChanged, which stored the parsed, rounded
                    ' text in Tag; this line replaces it with the unrounded station.
                    TextBoxBegStation.Tag = ((selAlignment).GetDistAtPoint(pointOnCurve) + selAlignment.StartingStation)

                End If
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Could not select begin point: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Autodesk.Civil.CivilException
            MessageBox.Show("Could not select begin point: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show("Could not select begin point: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on success, cancel and error alike, so the monitor never stays attached and the
            ' form always comes back.
            RemoveHandler civilEd.PointMonitor, New PointMonitorEventHandler(AddressOf civilEditor_PointMonitor)
            Me.Show()
        End Try


    End Sub

    Private Sub ButtonSelectEndStation_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectEndStation.Click

        Try

            Me.Hide()

            ' Same flow as the begin pick, writing the end box and its Tag.
            selAlignment = CType(ComboBoxAlignments.SelectedValue, Autodesk.Civil.DatabaseServices.Alignment)

            If selAlignment IsNot Nothing Then

                AddHandler civilEd.PointMonitor, New PointMonitorEventHandler(AddressOf civilEditor_PointMonitor)


                Dim getPointResult As PromptPointResult = civilEd.GetPoint(vbNewLine + "Select a point: ")
                civilEd.WriteMessage(vbNewLine)

                If getPointResult.Status = PromptStatus.OK Then
                    civilEd.WriteMessage(String.Format(vbNewLine + "Selected Point: ({0}, {1}, {2}){3}", pointOnCurve.X, pointOnCurve.Y, pointOnCurve.Z, vbNewLine))
                    TextBoxEndStation.Text = String.Format("{0}", ((selAlignment).GetDistAtPoint(pointOnCurve) + selAlignment.StartingStation).ToString("00+##.##"))
                    ' The unrounded end station replaces the value that TextChanged parsed from
                    ' the rounded text.
                    TextBoxEndStation.Tag = ((selAlignment).GetDistAtPoint(pointOnCurve) + selAlignment.StartingStation)

                End If

            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Could not select begin point: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Autodesk.Civil.CivilException
            MessageBox.Show("Could not select begin point: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show("Could not select begin point: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            RemoveHandler civilEd.PointMonitor, New PointMonitorEventHandler(AddressOf civilEditor_PointMonitor)
            Me.Show()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the sample stations from beginStation in steps of stationInterval, including
    ''' endStation when a step lands on it exactly. For 100, 350 and 100 the result is 100, 200,
    ''' 300. A begin past the end, or an interval that is not positive, gives an empty list.
    ''' </summary>
    Private Function GetStationSet(beginStation As Double,
                                   endStation As Double,
                                   stationInterval As Double) As List(Of Double)

        Dim stationList As New List(Of Double)

        Dim currentStation = beginStation

        If stationInterval <= 0 Then
            Return stationList
        End If

        While Not (currentStation > endStation)

            stationList.Add(currentStation)
            currentStation += stationInterval

        End While

        Return stationList

    End Function

    Private Sub ButtonCreate_Click(sender As System.Object, e As System.EventArgs) Handles ButtonCreate.Click


        ' Collects one entry per station that was processed without error; this is what
        ' CreateCSVReport writes.
        Dim elsStations As New Classes.ELS_Stations

        ' A Tag is Nothing when its box text failed to parse in TextChanged.
        If TextBoxBegStation.Tag Is Nothing OrElse TextBoxEndStation.Tag Is Nothing Then
            MessageBox.Show("The begin or end station is not a valid number.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        Dim beginStation As Double = TextBoxBegStation.Tag
        Dim endStation As Double = TextBoxEndStation.Tag

        ' The interval text is converted to Double implicitly; an interval of zero or less gives
        ' no stations, so the report holds only its header lines.
        Dim stations As List(Of Double) = GetStationSet(beginStation, endStation, TextBoxInterval.Text)

        selAlignment = CType(ComboBoxAlignments.SelectedValue, Autodesk.Civil.DatabaseServices.Alignment)

        ' The lock and the one transaction cover every station scan and the report, so the save
        ' dialog appears while the document is still locked.
        Using lock = civilDoc.LockDocument()
            Using trx = civilDb.TransactionManager.StartTransaction

                For Each stat As Double In stations

                    ' Stations from GetStationSet already fall in this range.
                    If stat >= beginStation And stat <= endStation Then

                        Dim typeFilter As String() = {"LINE", "ARC", "LWPOLYLINE", "POLYLINE", "AECC_SVFIGURE"}
                        Dim layerFilter As String() = {}

                        Dim existEOPPavePoints As New Point3dCollection
                        Dim existEOPPavePavIDs As New ObjectIdCollection
                        Dim existLanePavePoints As New Point3dCollection
                        Dim existLanePavePavIDs As New ObjectIdCollection


                        Dim initialDefaultFromConfigFile As Boolean = True

                        Dim error_msgEOP As String = ""
                        Dim error_msgLane As String = ""

                        Dim existPavStructs As New List(Of Classes.PavementStructure)
                        Dim pavementStructs As New Classes.PavementStructures

                        'Step 1.   Retrieve existing roadway information.
                        '          a. Create a perpendicular line at each developed slope station based on
                        '             lane/shoulder stripe and the edge of pavement lines at each station
                        '          b. The width of the lines should be long enough to encompass the full
                        '             width of the roadway

                        Dim swathOffset As Double = 50
                        ' swathOffset takes the left offset box and defSwathOffset the right one;
                        ' both are read again at every station.
                        Dim defSwathOffset As Double = 50

                        'line will represent the cross sectin along the alignment from the edge of pavement to the median stripe (divided) to the opposing edge of pavement for EXG roads with comon profile
                        If TextBoxLeftOffset IsNot Nothing Then
                            swathOffset = CDbl(TextBoxLeftOffset.Text)
                        End If

                        If TextBoxRightOffset IsNot Nothing Then
                            defSwathOffset = CDbl(TextBoxRightOffset.Text)
                        End If


                        selSurface = CType(ComboBoxSurfaces.SelectedValue, Autodesk.Civil.DatabaseServices.Surface)

                        ' These checks sit outside the inner Try, so a missing layer list ends the
                        ' whole handler before any report is built.
                        If existEOPLayerList Is Nothing Then
                            Throw New Exception("No EOP Layers")
                        End If

                        If existLaneLayerList Is Nothing Then
                            Throw New Exception("No Lane Layers")
                        End If

                        If RadioButtonUndividedRoadway.Checked Then
                            roadwayType = "undivided"
                        Else
                            roadwayType = "divided"
                        End If


                        '------------------------Get EOP Lines and Lane Lines Entities-------------------------------
                        PELTELINUtilities.Scan(selAlignment, stat, swathOffset, defSwathOffset, existEOPLayerList.ToArray(), typeFilter, layerFilter, existEOPPavePoints, existEOPPavePavIDs, initialDefaultFromConfigFile, error_msgEOP)
                        ' Both scans take the same station and offsets and differ only in their
                        ' layer list and output collections, which keeps edge points and lane
                        ' points apart.
                        PELTELINUtilities.Scan(selAlignment, stat, swathOffset, defSwathOffset, existLaneLayerList.ToArray(), typeFilter, layerFilter, existLanePavePoints, existLanePavePavIDs, initialDefaultFromConfigFile, error_msgLane)

                        Try
                            'Create Pavement Structures from Points
                            GetPaveStructs(selAlignment, selSurface, stat, existEOPPavePoints, existLanePavePoints, pavementStructs)

                            ' Each station gets its own collection of the structures found there.
                            Dim elsStation As New ELS_Station(stat, pavementStructs)
                            ' pavementStructs is created anew each iteration, so a station never
                            ' holds structures from another station.
                            elsStations.Add(elsStation)

                        Catch ex As Exception
                            ' A failing station is reported on the command line and left out, and
                            ' the loop moves on to the next station.
                            civilEd.WriteMessage(vbNewLine & ex.Message)
                        End Try

                    End If


                Next

                ' The report is written before Commit, with all stations already gathered.
                CreateCSVReport(elsStations)

                trx.Commit()

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Empty text sets the list to Nothing.
    ''' </summary>
    Private Sub TextBoxEOPLayers_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBoxEOPLayers.TextChanged
        ' "A\r\nB\r\n" gives {"A","B"}; inner blank lines still produce empty entries, and text
        ' that is only whitespace gives a list holding one empty string rather than Nothing.
        If TextBoxEOPLayers.Text <> String.Empty Then
            existEOPLayerList = TextBoxEOPLayers.Text.Trim().Split(New String() {vbNewLine}, StringSplitOptions.None).ToList()
        Else
            existEOPLayerList = Nothing
        End If
    End Sub

    Private Sub TextBoxLaneLayers_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBoxLaneLayers.TextChanged
        If TextBoxLaneLayers.Text <> String.Empty Then
            existLaneLayerList = TextBoxLaneLayers.Text.Trim().Split(New String() {vbNewLine}, StringSplitOptions.None).ToList()
        Else
            existLaneLayerList = Nothing
        End If
    End Sub

    Private Sub ButtonSelectEOPEntity_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectEOPEntity.Click

        Try
            Using civilLock As DocumentLock = civilDoc.LockDocument()
                Using civilTrans As Transaction = civilDb.TransactionManager.StartTransaction()

                    ' The form is hidden after the lock and transaction start, so the pick runs
                    ' inside them.
                    Me.Hide()

                    Dim pickedEntity As SelectedEntity = PromptForEntityEndingEventHandler.GetEntity(civilDoc, civilTrans, "Select a edge of pavment layer")


                    If pickedEntity IsNot Nothing Then
                        ' Layer names are compared case-insensitively, so "LaneLine_EP" counts as
                        ' a duplicate of "laneline_ep" and is not added twice.
                        Dim layers As List(Of String) = TextBoxEOPLayers.Text.Trim().Split(New String() {vbNewLine}, StringSplitOptions.None).ToList()

                        Dim unique As Boolean = True

                        For Each layer In layers
                            If pickedEntity.EntitysLayer.ToLower() = layer.ToLower() Then
                                unique = False
                            End If
                        Next

                        If unique Then
                            ' Appending fires TextChanged, which rebuilds existEOPLayerList to
                            ' include the new layer.
                            TextBoxEOPLayers.Text &= pickedEntity.EntitysLayer & vbNewLine
                        End If


                    End If

                End Using
            End Using


        Catch ex As Exception
            MessageBox.Show("Could not add layer: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Show()
        End Try


    End Sub

    Private Sub ButtonEOPClear_Click(sender As System.Object, e As System.EventArgs) Handles ButtonEOPClear.Click
        ' The empty text sets existEOPLayerList to Nothing through TextChanged, so Create stops
        ' with "No EOP Layers" until a layer is added.
        TextBoxEOPLayers.Text = String.Empty
    End Sub

    Private Sub ButtonSelectLaneEntity_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSelectLaneEntity.Click

        Try
            Using civilLock As DocumentLock = civilDoc.LockDocument()
                Using civilTrans As Transaction = civilDb.TransactionManager.StartTransaction()

                    Me.Hide()

                    Dim pickedEntity As SelectedEntity = PromptForEntityEndingEventHandler.GetEntity(civilDoc, civilTrans, "Select a edge of pavment layer")


                    If pickedEntity IsNot Nothing Then
                        Dim layers As List(Of String) = TextBoxLaneLayers.Text.Trim().Split(New String() {vbNewLine}, StringSplitOptions.None).ToList()

                        Dim unique As Boolean = True

                        For Each layer In layers
                            If pickedEntity.EntitysLayer.ToLower() = layer.ToLower() Then
                                unique = False
                            End If
                        Next

                        If unique Then
                            ' The append refreshes existLaneLayerList through TextChanged.
                            TextBoxLaneLayers.Text &= pickedEntity.EntitysLayer & vbNewLine
                        End If


                    End If

                End Using
            End Using


        Catch ex As Exception
            MessageBox.Show("Could not add layer: " + ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Show()
        End Try

    End Sub

    Private Sub ButtonLaneClear_Click(sender As System.Object, e As System.EventArgs) Handles ButtonLaneClear.Click
        TextBoxLaneLayers.Text = String.Empty
    End Sub


    Private Sub ComboBoxAlignments_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBoxAlignments.SelectedIndexChanged
        ' Changing the alignment resets both station boxes, and their TextChanged handlers
        ' recompute the Tags from the new text.
        Dim currentAlign = CType(ComboBoxAlignments.SelectedItem, Autodesk.Civil.DatabaseServices.Alignment)
        TextBoxBegStation.Text = currentAlign.StartingStation.ToString("00+##.##")
        TextBoxEndStation.Text = currentAlign.EndingStation.ToString("00+##.##")
    End Sub

    Private Sub TextBoxBegStation_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBoxBegStation.TextChanged
        Try

            ' Removing "+" turns "12+50" back into 1250. Text that does not parse clears Tag.
            Dim begStation As Double = CDbl(TextBoxBegStation.Text.Replace("+", ""))
            TextBoxBegStation.Tag = begStation

        Catch ex As Exception
            TextBoxBegStation.Tag = Nothing
        End Try

    End Sub

    Private Sub TextBoxEndStation_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBoxEndStation.TextChanged

        Try

            ' Same parse as the begin box: "12+50.5" becomes 1250.5, and text that fails to parse
            ' clears Tag.
            Dim endStation As Double = CDbl(TextBoxEndStation.Text.Replace("+", ""))
            TextBoxEndStation.Tag = endStation

        Catch ex As Exception
            TextBoxEndStation.Tag = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Runs on every cursor move during a station pick: it snaps the cursor to the selected
    ''' alignment, stores that point in pointOnCurve, and draws the station label, a red leader and
    ''' a red marker circle as transient graphics.
    ''' </summary>
    Public Sub civilEditor_PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)

        If e.Context IsNot Nothing Then

            Try
                Using cvlTrans As Transaction = civilDb.TransactionManager.StartTransaction()

                    Dim cvlAlign As Autodesk.Civil.DatabaseServices.Alignment = selAlignment

                    Dim isCvlAlignGood As Boolean = False

                    If cvlAlign IsNot Nothing Then
                        isCvlAlignGood = True
                    End If

                    Dim cursorPoint As Point3d = (e.Context.RawPoint)
                    ' With no alignment selected this call raises NullReferenceException, which
                    ' the outer Catch discards, so no graphics are drawn.
                    pointOnCurve = cvlAlign.GetClosestPointTo(cursorPoint, False)

                    ' Converts 10 screen pixels into drawing units so that the marker and label
                    ' keep a steady on-screen size; at 2 pixels per unit, 10 pixels is 5 units.
                    Dim pixelsPerUnit As Point2d = (e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(e.Context.RawPoint))
                    Dim pixelSizeWidth As Double = 10 / pixelsPerUnit.X
                    Dim pixelSizeHeight As Double = 10 / pixelsPerUnit.Y

                    'Draw station
                    Try

                        If isCvlAlignGood Then
                            Dim cvlstation As Double = 0
                            Dim cvlOffset As Double = 0

                            ' The label shows the station of the raw cursor point; the offset is
                            ' formatted but not drawn.
                            cvlAlign.StationOffset(cursorPoint.X, cursorPoint.Y, cvlstation, cvlOffset)

                            Dim s As String = cvlstation.ToString("00+##.##")
                            Dim o As String = cvlOffset.ToString("###.##")

                            Dim t As New DBText
                            t.SetDatabaseDefaults()
                            t.Color = Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.White)
                            ' The label sits about 10 pixels up and to the right of the cursor,
                            ' and its height follows the same pixel scale plus one unit.
                            t.Position = cursorPoint + New Vector3d(pixelSizeWidth, pixelSizeHeight, 0.0)
                            t.TextString = s
                            t.Height = (pixelSizeHeight + 1.0)

                            ' Draw text
                            e.Context.DrawContext.Geometry.Draw(t)
                            ' Each temporary entity is disposed right after drawing because it is
                            ' never added to the database.
                            t.Dispose()

                        End If

                    Catch ex As Exception

                    End Try


                    'Draw line from cursor point to curve
                    Dim ln As New Line(cursorPoint, pointOnCurve)

                    ln.Color = Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.Red)

                    ' Draw line
                    e.Context.DrawContext.Geometry.Draw(ln)
                    ln.Dispose()

                    'Draw circle at curve point
                    Dim c As New Circle(pointOnCurve, Vector3d.ZAxis, pixelSizeWidth)

                    c.Color = Autodesk.AutoCAD.Colors.Color.FromColor(System.Drawing.Color.Red)

                    ' Draw circle
                    e.Context.DrawContext.Geometry.Draw(c)
                    c.Dispose()

                    cvlTrans.Commit()


                End Using

            Catch ex As System.NullReferenceException
                'throw away, likely selecting other graphics
            Catch ex As Exception
                ' Any other exception is rethrown to the caller of the event.
                Throw
            End Try

        End If

    End Sub

    Public Sub selectOffset_PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)

        ' Moves under 0.001 units are ignored, so repeat events for a still cursor do no work.
        If (lastCursorPoint.DistanceTo(e.Context.RawPoint) < 0.001) Then
            Return
        End If

        lastCursorPoint = e.Context.RawPoint

        If CurveEntity = Nothing Then
            Return
        End If

        Dim cursorPoint As Point3d = (e.Context.RawPoint)
        ' Snaps to the shared curve rather than to the alignment.
        pointOnCurve = CurveEntity.GetClosestPointTo(cursorPoint, False)

    End Sub

    ''' <summary>
    ''' Orders the edge points into a chain and pairs them into pavement structures. The start is
    ''' the point with the most negative offset. The chain then always steps to the nearest
    ''' remaining point, and consecutive pairs (0-1, 2-3, ...) each become a PavementStructure built
    ''' with the lane points. For offsets -24, -12, 12 and 24 the chain runs -24, -12, 12, 24, which
    ''' gives the pairs (-24,-12) and (12,24).
    ''' </summary>
    Private Sub GetPaveStructs(align As Autodesk.Civil.DatabaseServices.Alignment,
                               surf As Autodesk.Civil.DatabaseServices.Surface,
                               stat As Double,
                               existingEOPPavePts As Point3dCollection,
                               existingLanePavePts As Point3dCollection,
                               ByRef pavementStructs As Classes.PavementStructures)


        Dim leftStartPoint As Point3d = New Point3d()
        Dim leftEndPoint As Point3d = Nothing
        ' This refers to the caller's collection itself, so the Remove calls below empty
        ' existingEOPPavePts.
        Dim pointsToPair As Point3dCollection = existingEOPPavePts
        Dim EOPClosestPoints As New Point3dCollection

        'First Loop through to Create Left Side Ranges and find first Left Point
        For Each itm As Point3d In existingEOPPavePts


            Dim alongPoint As Double = 0
            Dim offPoint As Double = 0

            align.StationOffset(itm.X, itm.Y, stat, offPoint)

            ' A negative offset puts the point on the left; keeping the most negative one picks
            ' the leftmost edge.
            If offPoint < 0 Then
                ' The origin stands for "not yet set". If no point has a negative offset,
                ' leftStartPoint stays at the origin and is not added below.
                If (leftStartPoint = New Point3d()) Then
                    leftStartPoint = itm
                Else

                    Dim alongStartPoint As Double = 0
                    Dim offStartPoint As Double = 0

                    align.StationOffset(leftStartPoint.X, leftStartPoint.Y, stat, offStartPoint)


                    If (offPoint < offStartPoint) Then
                        leftStartPoint = itm
                    End If


                End If

            End If
        Next

        'leftStartPoint set to first left point at stat. EOPClosestPoints has it added
        If leftStartPoint <> New Point3d() Then
            EOPClosestPoints.Add(leftStartPoint)
            'leftStartPoint removed from points to pair
            pointsToPair.Remove(leftStartPoint)
        End If

        ' With no left point, the chain starts from the origin, so the first point taken is the
        ' one nearest the origin.
        leftEndPoint = leftStartPoint

        'Second while loop that pairs points
        While (pointsToPair.Count <> 0)

            ' Every pass removes one point, so the loop ends after as many passes as there were
            ' points left; a duplicate point is removed one copy at a time.
            Dim currentPoint As Point3d = GetClosestPointToPoint(leftEndPoint, pointsToPair)
            'Loop through all points to find closest point to leftEndPoint. Make this pointpair to left EndPoint
            leftEndPoint = currentPoint
            pointsToPair.Remove(currentPoint)
            EOPClosestPoints.Add(currentPoint)

        End While


        ' Pairs run in chain order, so with 4 points the loop visits i = 0 and i = 2.
        For i = 0 To EOPClosestPoints.Count() - 1 Step 2

            ' An exception from this loop reaches the per-station Catch in ButtonCreate_Click.
            pavementStructs.Add(New Classes.PavementStructure(selAlignment, surf, stat, EOPClosestPoints(i), EOPClosestPoints(i + 1), existingLanePavePts))

        Next


    End Sub

    ''' <summary>
    ''' Returns the point of pointCol nearest to point; an empty collection yields the origin.
    ''' A negative minLength marks "nothing found yet".
    ''' </summary>
    Private Function GetClosestPointToPoint(point As Point3d, ByRef pointCol As Point3dCollection) As Point3d

        Dim minLength As Double = -1
        Dim closestPoint As New Point3d()

        For Each cp As Point3d In pointCol
            Dim tempLength As Double = point.DistanceTo(cp)
            If minLength < 0 Then
                minLength = tempLength
                closestPoint = cp
            Else
                ' The strict comparison keeps the first point found when distances tie.
                If (tempLength < minLength) Then
                    minLength = tempLength
                    closestPoint = cp
                End If
            End If
        Next

        Return closestPoint

    End Function

    ''' <summary>
    ''' Splits edge points by side of the alignment and returns, through the ByRef arguments, an
    ''' inner and an outer point for each side. The split follows roadwayType, set by
    ''' ButtonCreate_Click. A side with too few points leaves its two outputs as the caller passed
    ''' them.
    ''' </summary>
    Private Sub GetPaveStructSides(align As Autodesk.Civil.DatabaseServices.Alignment,
                                        stat As Autodesk.Civil.DatabaseServices.Station,
                                        existingEOPPavePts As Point3dCollection,
                                        ByRef leftClosest As Point3d,
                                        ByRef leftSecondClosest As Point3d,
                                        ByRef rightClosest As Point3d,
                                        ByRef rightSecondClosest As Point3d)


        'Create dictionary of left and right offsets
        Dim leftCPs As New Dictionary(Of Point3d, Double)
        ' Points at offset zero go into neither dictionary; a point appearing twice makes Add
        ' throw, because each point is a key.
        Dim rightCPs As New Dictionary(Of Point3d, Double)
        For Each itm As Point3d In existingEOPPavePts

            Dim offset As Double = 0.0
            align.StationOffset(itm.X, itm.Y, stat.RawStation, offset)

            If (offset < 0) Then
                leftCPs.Add(itm, offset)
            End If

            If (offset > 0) Then
                rightCPs.Add(itm, offset)
            End If

        Next

        Dim leftFirstClosest = New KeyValuePair(Of Point3d, Double)
        Dim leftSSClosest = New KeyValuePair(Of Point3d, Double)
        Dim rightFirstClosest = New KeyValuePair(Of Point3d, Double)
        Dim rightSSClosest = New KeyValuePair(Of Point3d, Double)

        ' For an undivided road, each side's inner point is the alignment location at the station,
        ' with Z set to 0.
        If roadwayType.ToLower() = "undivided" Then

            'Undivided case, the alignment point is the inside edge of each side
            If (leftCPs.Count > 0) Then
                ' Ends with the left point of most negative offset, which is the outermost left
                ' edge.
                leftSSClosest = leftCPs.First()
                For Each itm In leftCPs
                    If (itm.Value < leftSSClosest.Value) Then
                        leftSSClosest = itm
                    End If
                Next

                leftClosest = New Point3d(stat.Location.X, stat.Location.Y, 0.0)
                leftSecondClosest = leftSSClosest.Key

            End If

            If (rightCPs.Count > 0) Then
                rightSSClosest = rightCPs.First()
                For Each itm In rightCPs
                    If (itm.Value < rightFirstClosest.Value) Then
                        rightFirstClosest = itm
                    ElseIf (itm.Value > rightFirstClosest.Value) And (itm.Value < rightSSClosest.Value) Then
                        rightSSClosest = itm
                    End If
                Next

                rightClosest = New Point3d(stat.Location.X, stat.Location.Y, 0.0)
                rightSecondClosest = rightSSClosest.Key

            End If

        Else

            'Standard case, closest several points should favor, first & last
            If (leftCPs.Count >= 2) Then
                ' A divided road needs at least two points on a side; with fewer, that side's
                ' outputs stay unchanged.
                leftFirstClosest = leftCPs.First()
                leftSSClosest = leftCPs.Last()
                For Each itm In leftCPs
                    If (itm.Value < leftFirstClosest.Value) Then
                        leftFirstClosest = itm
                    ElseIf (itm.Value > leftFirstClosest.Value) And (itm.Value < leftSSClosest.Value) Then
                        leftSSClosest = itm
                    End If
                Next

                ' leftFirstClosest ends with the most negative left offset, because it is replaced
                ' whenever a smaller value appears.
                leftClosest = leftFirstClosest.Key
                leftSecondClosest = leftSSClosest.Key

            End If

            If (rightCPs.Count >= 2) Then

                rightFirstClosest = rightCPs.First()
                rightSSClosest = rightCPs.Last()
                For Each itm In rightCPs
                    If (itm.Value < rightFirstClosest.Value) Then
                        rightFirstClosest = itm
                    ElseIf (itm.Value > rightFirstClosest.Value) And (itm.Value < rightSSClosest.Value) Then
                        rightSSClosest = itm
                    End If
                Next

                rightClosest = rightFirstClosest.Key
                rightSecondClosest = rightSSClosest.Key


            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes one CSV row per station that has both a left and a right pavement structure, then
    ''' hands the text to SaveFile.
    ''' </summary>
    Private Sub CreateCSVReport(els_Stations As ELS_Stations)


        Dim sb As StringBuilder = New StringBuilder()

        ' Uses the selected alignment and surface fields as they are when the report is written.
        sb.AppendLine($"Alignment: {selAlignment.Name} Surface: {selSurface.Name}")
        ' Six commas put "Right Side" in column 7, over the right group's first column in the rows
        ' below.
        sb.AppendLine($"Left Side,,,,,,Right Side")
        sb.AppendLine($"Station,Left Elev,Length,Right Elev,Slope,,Left Elev,Length,Right Elev,Slope")


        For Each elsStation As ELS_Station In els_Stations

            Dim leftPaveStruct As PavementStructure = elsStation.ELS_StationLeftPavementStructure
            Dim rightPaveStruct As PavementStructure = elsStation.ELS_StationRightPavementStructure

            Dim leftStringOut As String = String.Empty
            Dim rightStringOut As String = String.Empty
            Dim otherStringsOut As String = String.Empty

            ' Stations missing either side are left out of the file without notice.
            If (leftPaveStruct IsNot Nothing And rightPaveStruct IsNot Nothing) Then

                ' The station prints as "0+00.##", so 1250.5 becomes "12+50.5"; slopes are written
                ' as absolute values, and the empty field in column 6 separates the sides.
                sb.AppendLine($"{leftPaveStruct.PS_Station.ToString("0+00.##")},{leftPaveStruct.LeftElevation.ToString("0.####")},{leftPaveStruct.Length.ToString("0.####")},{leftPaveStruct.RightElevation.ToString("0.####")},{Math.Abs(leftPaveStruct.Slope).ToString("0.####")},,{rightPaveStruct.LeftElevation.ToString("0.####")},{rightPaveStruct.Length.ToString("0.####")},{rightPaveStruct.RightElevation.ToString("0.####")},{Math.Abs(rightPaveStruct.Slope).ToString("0.####")}")


            End If
        Next

        ' A cancelled dialog discards the report.
        SaveFile(sb)

    End Sub

    'Save the report text to a CSV file chosen by the user
    Public Sub SaveFile(sb As StringBuilder)
        ' Asks for a CSV path, writes the report there and opens the file with the program the
        ' system associates with it.
        Dim fileName As String = String.Empty

        Dim sfDialog As New SaveFileDialog()
        sfDialog.Filter = "csv files (*.csv)|*.csv|All files (*.*)|*.*"
        sfDialog.FilterIndex = 1
        sfDialog.RestoreDirectory = True

        Try

            Dim saveResult As DialogResult = sfDialog.ShowDialog()
            If saveResult = DialogResult.Cancel Then
                Return
            End If

            If (saveResult = DialogResult.OK) Then

                Dim myStream As Stream
                ' OpenFile creates or opens the chosen file so that write access can be checked
                ' before any text is written.
                myStream = sfDialog.OpenFile()

                If (myStream IsNot Nothing) Then

                    If (Not myStream.CanWrite) Then
                        Throw New Exception("Unable to write to file, please make sure you have permision to write to this director, or contact your administrator.")
                    End If

                    ' The stream is closed before WriteAllText, which opens the file again by name
                    ' and replaces its contents.
                    myStream.Close()
                    File.WriteAllText(sfDialog.FileName, sb.ToString())

                End If


                ' Runs for any OK result, even when OpenFile returned no stream and nothing was
                ' written.
                Process.Start(sfDialog.FileName)

            Else
                ' A result other than OK or Cancel lands in the catch below and shows the save error.
                Throw New Exception("Unable to save file, please make sure you have permission to this director, or contact your administrator.")
            End If

        Catch ex As Exception
            ' The message names the chosen path, which is empty if the dialog itself failed.
            MessageBox.Show("Unable to save file.  The file may be in use by another application, or you do not have permissions to save to the following location: " + sfDialog.FileName, "Unable to Save File", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

End Class
