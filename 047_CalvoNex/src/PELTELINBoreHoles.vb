' Adds geotechnical bore hole graphics to a Civil 3D drawing. A command lists the drawing's
' alignments and surfaces in a dialog, loads bore data from the chosen file, turns equation
' stations into raw stations and samples missing top elevations from the chosen surface. Collected
' errors are shown for the user to accept before anything is drawn. Plan blocks are placed against
' the bore alignment, then stations and offsets are re-expressed against the view alignment when
' it differs, and stratified dynamic block columns are placed in the section views of that
' alignment's sample lines. Block definitions are copied from library drawings before insertion,
' and each insertion helper runs its own transaction under a document lock, collecting new object
' ids that can be made into a named group.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.Colors
Imports Entity = Autodesk.AutoCAD.DatabaseServices.Entity
Imports Surface = Autodesk.Civil.DatabaseServices.Surface

Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Publishing
''' <summary>
''' The fields are shared by the command entry point and its helpers. The byPercentage flag, set
''' from the dialog on each run, is read later by addSectionPoints to choose how bores are matched
''' to sample lines.
''' </summary>
Public Class PELTELINBoreHoles
    ''' <summary>
    ''' Number of stratum slots the section dynamic block exposes (stratum_1 to stratum_10).
    ''' Thickness lists shorter than this are padded with zeros, so the fixed indexes read in
    ''' InsertDynamicBlockMSWithAttributes exist.
    ''' </summary>
    Private Const maxSoilEntries = 10
    ''' <summary>
    ''' Civil document handle. GetCivilObject sets it, and each name lookup helper sets it again
    ''' before it reads alignment or surface ids.
    ''' </summary>
    Private m_doc As CivilDocument = Nothing
    Private m_trans As Transaction = Nothing
    Private m_Database As Database = Nothing
    Private m_Editor As Editor = Nothing
    ''' <summary>
    ''' True means the windows around a sample line are percentages of the spacing to its
    ''' neighbouring sample lines. False means they are absolute station distances before and after
    ''' it.
    ''' </summary>
    Dim byPercentage As Boolean = True
#Region "Main Routine"
    ''' <summary>
    ''' The Session flag runs the command in the application context. Each helper that writes to the
    ''' drawing therefore takes a document lock of its own.
    ''' </summary>
    <CommandMethod("PELTELINBoreHole", CommandFlags.Session)>
    Sub BoreHole()
        Dim objectlist As ObjectIdCollection

        ' Caches the active database, editor and Civil document before the dialog lists are
        ' filled.
        GetCivilObject()


        'Create Main Form
        Dim frmMainDialog As New frmMain1
        frmMainDialog.Text = "PELTELIN Bore Hole Generator v." & My.Application.Info.Version.ToString


        'get list of available alignments and surfaces
        If (populateAlignmentList(frmMainDialog) = True) AndAlso (populateViewAlignmentList(frmMainDialog) = True) AndAlso (populateSurfaceList(frmMainDialog) = True) Then
            'show form
            If (Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmMainDialog) = DialogResult.OK) Then

                ' An empty filename means OK was pressed without a bore file. Nothing is
                ' processed, but the completion message below still appears.
                If frmMainDialog.filename <> "" Then 'user selected a file

                    ' Fallback values used when the dialog text boxes are not numeric. The width
                    ' becomes the overall_width of each section column, and the text size is
                    ' handed to the block insertion helper.
                    Dim horizontalBoreScale As Double = 1.5
                    Dim baseTextSize As Double = 0.07


                    If frmMainDialog.rbPercentage.Checked = True Then
                        byPercentage = True
                    Else
                        byPercentage = False
                    End If
                    ' create bore holes
                    Dim borelist As BoreHoleData
                    Dim errorList As New List(Of String)

                    ' The input type chooses the constructor. "brhmtl" reads a bore file together
                    ' with a separate material file, and "xlsx" reads one workbook. Both
                    ' constructors append problems found while reading to errorList.
                    If frmMainDialog.inputType = "brhmtl" Then
                        borelist = New BoreHoleData(frmMainDialog.filename, frmMainDialog.materialFilename, errorList)
                    End If
                    If frmMainDialog.inputType = "xlsx" Then
                        borelist = New BoreHoleData(frmMainDialog.filename, errorList)
                    End If

                    If IsNumeric(frmMainDialog.txtHorizontalBoreScale.Text) Then
                        horizontalBoreScale = Convert.ToDouble(frmMainDialog.txtHorizontalBoreScale.Text)
                    End If
                    If IsNumeric(frmMainDialog.TxtTextHeight.Text) Then
                        baseTextSize = Convert.ToDouble(frmMainDialog.TxtTextHeight.Text)
                    End If
                    ' Alignment and surface are fetched by the names selected in the combo boxes.
                    ' These objects drive equation resolution, elevation sampling and plan
                    ' placement.
                    Dim alignment As Alignment = getSelectedAlignment(frmMainDialog.comboBoxAlignment.SelectedItem.ToString)
                    Dim surface As Surface = getSelectedSurface(frmMainDialog.comboBoxSurface.SelectedItem.ToString)

                    ' Equation stations are resolved first, so that the station range test and
                    ' PointLocation in CalcLocationOnSurface receive raw stations.
                    ConvertStationsToRawStations(alignment, borelist)
                    getBoreElevationsFromSurface(alignment, surface, borelist, errorList)

                    ' In percentage mode these values are percentages of sample line spacing; in
                    ' distance mode they are station distances. Text that is not numeric gives 0,
                    ' which shrinks that side's window to the station itself.
                    Dim distanceInFront As Double
                    If IsNumeric(frmMainDialog.txtDistanceBefore.Text) Then
                        distanceInFront = frmMainDialog.txtDistanceBefore.Text
                    Else
                        distanceInFront = 0
                    End If

                    Dim distanceBehind As Double
                    If IsNumeric(frmMainDialog.txtDistanceAfter.Text) Then
                        distanceBehind = frmMainDialog.txtDistanceAfter.Text
                    Else
                        distanceBehind = 0

                    End If

                    ' Runs after elevation sampling, so its rows appear after any elevation errors
                    ' in the error list.
                    ReportEmptyBoreEntries(borelist, errorList)

                    Dim r As DialogResult
                    ' Each error string has the form "message,label". Splitting on commas keeps
                    ' the first two fields for the grid's two columns, and anything after a second
                    ' comma is not shown.
                    If errorList.Count > 0 Then
                        Dim errFrm As New frmErrors
                        For Each errStr As String In errorList
                            Dim erow As String() = errStr.Split(",")
                            Dim newerow As String() = {erow(0), erow(1)}
                            errFrm.dataGridErrors.Rows.Add(newerow)
                        Next
                        r = errFrm.ShowDialog
                    End If

                    ' r keeps its default value when no error dialog was shown. Drawing therefore
                    ' proceeds with no errors, or when the user answered Yes to the error list;
                    ' any other result skips all graphics.
                    If errorList.Count = 0 OrElse r = DialogResult.Yes Then
                        ' Plan graphics are made before the station and offset conversion below,
                        ' because plan positions are computed on the bore alignment from the
                        ' stations as read and equation-resolved.
                        If frmMainDialog.cbPlanGraphics.Checked = True Then
                            addPlanPoints(alignment, surface, frmMainDialog.cbGroup.Checked, borelist)
                        End If

                        ' When the view alignment differs, each bore's station and offset are
                        ' rewritten against the view alignment. From here on they no longer refer
                        ' to the bore alignment.
                        Dim boreholealignment As Alignment = getSelectedAlignment(frmMainDialog.comboBoxAlignment.Text)
                        If frmMainDialog.comboBoxAlignment.Text <> frmMainDialog.ComboBoxViewAlignment.Text Then
                            Dim boreviewAlignment = getSelectedAlignment(frmMainDialog.ComboBoxViewAlignment.Text)
                            ConvertStationOffsetValues(boreholealignment, boreviewAlignment, borelist, errorList)
                        End If

                        ' Section columns are placed on the sample line groups of the view
                        ' alignment, which matches the stations converted above.
                        alignment = getSelectedAlignment(frmMainDialog.ComboBoxViewAlignment.SelectedItem.ToString)
                        If frmMainDialog.cbSectionView.Checked = True Then

                            addSectionPoints(alignment, surface, borelist, distanceInFront, distanceBehind, baseTextSize, horizontalBoreScale, frmMainDialog.cbShowBoringInfo.Checked, frmMainDialog.cbGroup.Checked)
                        End If
                    End If

                End If
                MsgBox("Processing Complete")
            Else
                'dialog cancelled
            End If
        Else
            MsgBox("No alignments and/or surfaces are detected in your current file. " & vbNewLine & "Bore Tools will now exit", vbCritical)
        End If

        If (m_trans IsNot Nothing) Then
            m_trans.Dispose()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Writes each bore station, rounded to two decimals, on its own line of the given file, then
    ''' closes the writer.
    ''' </summary>
    Private Sub outputStations(borestuff As BoreHoleData, filename As String)
        Dim writer As New IO.StreamWriter(filename)
        For Each bh In borestuff.boreHoleList
            writer.WriteLine(Math.Round(bh.boreStation, 2).ToString)
        Next
        writer.Close()
    End Sub

    'obsolete
    <CommandMethod("FDOTSPTBores", CommandFlags.Session)>
    Public Sub FDOTSPTBores()


    End Sub

    ''' <summary>
    ''' Adds one error row of the form "Borehole with no material entries encountered,&lt;label&gt;"
    ''' for each bore whose soil box list is Nothing or empty. The bores themselves are left in
    ''' boreData.
    ''' </summary>
    Private Sub ReportEmptyBoreEntries(ByRef boreData As BoreHoleData, ByRef errorList As List(Of String))
        Dim removeList As New List(Of boreHole)

        For Each bh As boreHole In boreData.boreHoleList
            If bh.boreBoxes Is Nothing OrElse bh.boreBoxes.Count = 0 Then
                removeList.Add(bh)
                errorList.Add("Borehole with no material entries encountered," & bh.boreLabel)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves each bore from the bore alignment to the view alignment through drawing coordinates.
    ''' PointLocation gives the plan point at the old station and offset, and StationOffset projects
    ''' that point onto the view alignment. The first output of StationOffset, held in soffset,
    ''' becomes the new station, and the second, held in newstation, becomes the new offset. When
    ''' either call throws, the bore keeps its old values and an error row names both alignments.
    ''' </summary>
    Private Sub ConvertStationOffsetValues(ByVal boreAlign As Alignment, ByVal viewAlign As Alignment, ByRef boreData As BoreHoleData, ByRef errorList As List(Of String))
        Dim northing As Double
        Dim easting As Double
        Dim soffset As Double
        Dim newstation As Double
        Dim newoffset As Double
        For Each bh As boreHole In boreData.boreHoleList
            Try
                ' The variable named northing receives the first coordinate PointLocation returns
                ' and is passed as the first coordinate to StationOffset, so the pair is used
                ' consistently.
                boreAlign.PointLocation(bh.boreStation, bh.boreOffset, northing, easting)
                viewAlign.StationOffset(northing, easting, soffset, newstation)
                bh.boreStation = soffset
                bh.boreOffset = newstation
            Catch er As System.Exception
                errorList.Add("Station/Offset conversion error," & bh.boreLabel & " station/offset:" & bh.boreStation.ToString & "/" & bh.boreOffset.ToString & ":" & boreAlign.Name & " to " & viewAlign.Name)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Fills in top elevations only for bores left without one by the input file. A thrown
    ''' exception and a point left at NaN produce the same error row.
    ''' </summary>
    Private Sub getBoreElevationsFromSurface(ByVal oAlignment As Alignment, ByVal oSurface As Surface, ByRef boreData As BoreHoleData, ByRef errorList As List(Of String))
        Dim elevationpoint As New Point3d
        For Each bh As boreHole In boreData.boreHoleList
            ' Only bores with no elevation from the input file are looked up. Points off the
            ' surface or outside the station range are logged to the event viewer by
            ' CalcLocationOnSurface rather than thrown and leave the point unset, so they add a row here.
            If bh.boreElevation = "" Then 'if not elevation value got from elevation file, get it from the surface
                Try
                    ' The reset to NaN is what reveals a failed lookup, since
                    ' CalcLocationOnSurface leaves its output point untouched when it only logs an
                    ' event.
                    elevationpoint = New Point3d(Double.NaN, Double.NaN, Double.NaN)
                    CalcLocationOnSurface(oSurface, oAlignment, bh.boreStation, bh.boreOffset, elevationpoint)
                    If Double.IsNaN(elevationpoint.Z) Then
                        errorList.Add("Bore Surface Elevation Calculation from Surface Error," & bh.boreLabel)
                    Else
                        ' Stores the sampled elevation on the bore. addSectionPoints reads it back
                        ' as a Double to position the column top.
                        bh.boreElevation = elevationpoint.Z
                    End If
                Catch err As System.Exception
                    errorList.Add("Bore Surface Elevation Calculation from Surface Error," & bh.boreLabel)
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds every alignment name in the drawing to the bore alignment combo box, in the order the
    ''' Civil document returns the ids, and selects the first one. Returning False when there are
    ''' none makes the command stop with a message. Objects are only read, so the transaction ends
    ''' without a commit.
    ''' </summary>
    Private Function populateAlignmentList(ByRef frm As frmMain1) As Boolean

        Dim acDoc As Document
        Dim acCurDb As Database
        Dim col As ObjectIdCollection


        Dim acDocMgr As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        acDoc = acDocMgr.MdiActiveDocument
        acCurDb = acDoc.Database

        m_doc = CivilApplication.ActiveDocument

        ' Start a transaction
        Using m_trans As Transaction = acCurDb.TransactionManager.StartTransaction()
            col = m_doc.GetAlignmentIds

            For Each ActualID As ObjectId In col
                Dim astandID As ObjectId
                Dim curAlignment As Autodesk.Civil.DatabaseServices.Alignment = m_trans.GetObject(ActualID, OpenMode.ForRead)
                Dim alignmentName As String = curAlignment.Name


                frm.comboBoxAlignment.Items.Add(alignmentName)

            Next
        End Using

        If frm.comboBoxAlignment.Items.Count > 0 Then
            frm.comboBoxAlignment.SelectedIndex = 0
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Fills the view alignment combo box the same way as the bore alignment list and preselects
    ''' the first name, so both boxes start on the same alignment. With equal names, the station and
    ''' offset conversion step is skipped.
    ''' </summary>
    Private Function populateViewAlignmentList(ByRef frm As frmMain1) As Boolean

        Dim acDoc As Document
        Dim acCurDb As Database


        Dim acDocMgr As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        acDoc = acDocMgr.MdiActiveDocument
        acCurDb = acDoc.Database

        m_doc = CivilApplication.ActiveDocument


        Dim col As ObjectIdCollection

        ' Start a transaction
        Using m_trans As Transaction = acCurDb.TransactionManager.StartTransaction()
            col = m_doc.GetAlignmentIds




            For Each ActualID As ObjectId In col
                Dim astandID As ObjectId
                Dim curAlignment As Autodesk.Civil.DatabaseServices.Alignment = m_trans.GetObject(ActualID, OpenMode.ForRead)
                Dim alignmentName As String = curAlignment.Name


                frm.ComboBoxViewAlignment.Items.Add(alignmentName)

            Next
        End Using

        If frm.ComboBoxViewAlignment.Items.Count > 0 Then
            frm.ComboBoxViewAlignment.SelectedIndex = 0
            Return True
        Else
            Return False
        End If


    End Function
    ''' <summary>
    ''' Returns the first alignment whose name matches the given name ignoring case, or Nothing when
    ''' none matches. The search walks the Civil document's alignment ids inside a read-only
    ''' transaction.
    ''' </summary>
    Private Function getSelectedAlignment(ByVal alignmentName As String) As Alignment


        Dim myAlign As Autodesk.Civil.DatabaseServices.Alignment = Nothing

        Dim acDoc As Document
        Dim acCurDb As Database


        Dim acDocMgr As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        acDoc = acDocMgr.MdiActiveDocument
        acCurDb = acDoc.Database

        m_doc = CivilApplication.ActiveDocument


        Dim col As ObjectIdCollection

        ' Start a transaction
        Using m_trans As Transaction = acCurDb.TransactionManager.StartTransaction()
            col = m_doc.GetAlignmentIds




            For Each ActualID As ObjectId In col
                Dim astandID As ObjectId
                Dim curAlignment As Autodesk.Civil.DatabaseServices.Alignment = m_trans.GetObject(ActualID, OpenMode.ForRead)
                Dim curAlignmentName As String = curAlignment.Name


                ' Both names are lowered before comparing, so "Main" and "MAIN" select the same
                ' alignment.
                If curAlignment.Name.ToLower = alignmentName.ToLower Then
                    myAlign = curAlignment
                    Exit For
                End If
            Next
        End Using


        Return myAlign

    End Function
    ''' <summary>
    ''' Returns the first surface whose name matches the given name ignoring case, or Nothing when
    ''' none matches, by the same read-only id walk used for alignments.
    ''' </summary>
    Private Function getSelectedSurface(ByVal surfaceName As String) As Surface


        Dim mySurface As Autodesk.Civil.DatabaseServices.Surface = Nothing

        Dim acDoc As Document
        Dim acCurDb As Database


        Dim acDocMgr As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        acDoc = acDocMgr.MdiActiveDocument
        acCurDb = acDoc.Database

        m_doc = CivilApplication.ActiveDocument


        Dim col As ObjectIdCollection

        ' Start a transaction
        Using m_trans As Transaction = acCurDb.TransactionManager.StartTransaction()
            col = m_doc.GetSurfaceIds




            For Each ActualID As ObjectId In col
                Dim astandID As ObjectId
                Dim curSurface As Autodesk.Civil.DatabaseServices.Surface = m_trans.GetObject(ActualID, OpenMode.ForRead)
                Dim curSurfaceName As String = curSurface.Name


                If curSurface.Name.ToLower = surfaceName.ToLower Then
                    mySurface = curSurface
                    Exit For
                End If
            Next
        End Using


        Return mySurface

    End Function

    ''' <summary>
    ''' Draws a soil column for each bore that falls near each sample line of the alignment, in
    ''' every section view of that sample line. Everything runs inside one outer transaction under a
    ''' document lock. The insertion helpers start transactions on the same database, which nest in
    ''' the outer one, so their work is kept only when the outer transaction commits. An AutoCAD
    ''' exception disposes the outer transaction without a commit, so none of the run's section
    ''' graphics remain, and a message is shown.
    ''' </summary>
    Private Sub addSectionPoints(ByVal oAlignment As Alignment, ByVal oSurface As Surface, ByVal boreData As BoreHoleData, ByVal infront As Double, ByVal behind As Double, ByVal baseTextSize As Double, ByVal horizontalBoreSize As Double, ByVal showBoreInfo As Boolean, ByVal creatGraphicGroup As Boolean)

        Try


            Cursor.Current = Cursors.WaitCursor

            Dim ids As ObjectIdCollection = New ObjectIdCollection

            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor
            Using docloc As DocumentLock = doc.LockDocument
                Using Trans As Transaction = db.TransactionManager.StartTransaction
                    Dim id As ObjectId
                    ' for all the sample line groups of this alignment, do the following:
                    If CopyBlockToLocal(My.Settings.SectionBlockName, My.Settings.BoreHoleBlockLibrary) Then

                        For Each id In oAlignment.GetSampleLineGroupIds
                            Dim currgroup As SampleLineGroup = Trans.GetObject(id, OpenMode.ForRead)

                            Dim elevation As Double = 0
                            Dim totalnumberofslines As Integer = currgroup.GetSampleLineIds.Count
                            Dim currSLnumber As Integer = 0

                            ' Collects every sample line station in the group's id order before
                            ' the main loop, so each sample line's neighbours can be read by
                            ' index.
                            Dim sampleStations As New List(Of Double)
                            For Each slid As ObjectId In currgroup.GetSampleLineIds
                                Dim sline As SampleLine = Trans.GetObject(slid, OpenMode.ForRead)
                                sampleStations.Add(sline.Station)
                            Next

                            ' for each sample line in the group of sample lines, do the following:
                            For Each slid As ObjectId In currgroup.GetSampleLineIds
                                Dim sline As SampleLine = Trans.GetObject(slid, OpenMode.ForRead)


                                Dim boresToPlace As New List(Of boreHole)

                                ' Percentage windows need a neighbouring sample line, so they are
                                ' used only when the group has more than one. A single sample line
                                ' falls back to distance mode even when percentage is selected.
                                ' For the first sample line the previous station equals the
                                ' current one, giving a back window of 0, and for the last one the
                                ' forward window is 0.
                                If (byPercentage And currgroup.GetSampleLineIds.Count > 1) Then
                                    'set previous station and current station
                                    If currSLnumber = 0 Then
                                        'first station
                                        boresToPlace = getBoreholesAtStationByPercentage(sampleStations(currSLnumber), sampleStations(currSLnumber), sampleStations(currSLnumber + 1), infront, behind, boreData)
                                    ElseIf currSLnumber = totalnumberofslines - 1 Then
                                        'last station
                                        boresToPlace = getBoreholesAtStationByPercentage(sampleStations(currSLnumber), sampleStations(currSLnumber - 1), sampleStations(currSLnumber), infront, behind, boreData)
                                    Else
                                        'somewhere in the middle
                                        boresToPlace = getBoreholesAtStationByPercentage(sampleStations(currSLnumber), sampleStations(currSLnumber - 1), sampleStations(currSLnumber + 1), infront, behind, boreData)
                                    End If
                                Else
                                    boresToPlace = getBoreholesAtStationByDistance(sline.Station, infront, behind, boreData)
                                End If

                                ' Incremented after the bore search, so during the search it
                                ' equals the index in sampleStations of the sample line being
                                ' handled.
                                currSLnumber += 1

                                If boresToPlace IsNot Nothing AndAlso boresToPlace.Count > 0 Then

                                    Dim secid As ObjectId
                                    'for each section view in the sample line, do the following:
                                    For Each secid In sline.GetSectionViewIds()

                                        For Each bh As boreHole In boresToPlace
                                            ' A bore whose elevation was not found (listed among the errors) has no column top.
                                            If bh.boreElevation = "" Then Continue For
                                            Dim boreStationLabel As String = ""
                                            elevation = bh.boreStation


                                            ' The section view and its style are read for every
                                            ' bore. The style's vertical exaggeration scales every
                                            ' depth drawn below the column top.
                                            Dim secview As SectionView = Trans.GetObject(secid, OpenMode.ForRead)
                                            'get current vertical exageration
                                            Dim vexag As Double = 1.0
                                            Dim theStyle As Styles.SectionViewStyle = Trans.GetObject(secview.StyleId, OpenMode.ForRead)
                                            Dim SectionGraphStyle As Styles.GraphStyle = theStyle.GraphStyle
                                            vexag = SectionGraphStyle.VerticalExaggeration

                                            Dim bl As Point3d = New Point3d
                                            Dim calcX As Double
                                            Dim calcY As Double
                                            ' Converts the bore's offset and top elevation into
                                            ' drawing X and Y within this section view. The column
                                            ' block is inserted at this point, and the water
                                            ' markers and labels are placed relative to it.
                                            secview.FindXYAtOffsetAndElevation(bh.boreOffset, CType(bh.boreElevation, Double), calcX, calcY)
                                            Dim calcZ As Double
                                            bl = New Point3d(calcX, calcY, calcZ)

                                            Dim insertpoint As Point3d
                                            Dim arratStr As ArrayList = New ArrayList
                                            Dim arratCust As ArrayList = New ArrayList

                                            Dim bottomelev As Double = 0
                                            Dim heightofbore As Double = 0
                                            Dim lastelev As Double = 0
                                            ' Turns cumulative bottom depths into layer
                                            ' thicknesses multiplied by the exaggeration. For
                                            ' example, depths 2, 5 and 9 with exaggeration 10 give
                                            ' 20, 30 and 40. heightofbore ends at the last depth,
                                            ' 9, and soil type names are collected in the same
                                            ' order.
                                            For Each bb As soilbox In bh.boreBoxes()

                                                If heightofbore < bb.boreDepth Then
                                                    heightofbore = bb.boreDepth
                                                End If
                                                heightofbore = bb.boreDepth

                                                arratStr.Add(bb.boreSoilType)
                                                arratCust.Add((bb.boreDepth - bottomelev) * vexag)

                                                bottomelev = bb.boreDepth
                                                lastelev = bb.boreDepth
                                            Next

                                            ' Pads the thickness and name lists to ten entries,
                                            ' then appends two more. With up to ten boxes the
                                            ' lists hold twelve entries, and indexes 10 and 11
                                            ' (read as water_level and water24_level) are 0. With
                                            ' more than ten boxes, the extra thicknesses fall at
                                            ' those indexes instead.
                                            If arratCust.Count < maxSoilEntries Then
                                                Dim itemct As Integer = arratCust.Count + 1
                                                For i As Integer = itemct To maxSoilEntries
                                                    arratCust.Add(0)
                                                    arratStr.Add("")
                                                Next
                                            End If
                                            arratCust.Add(0)
                                            arratStr.Add("")
                                            arratCust.Add(0)
                                            arratStr.Add("")

                                            ' Water markers sit to the right of the column, 2
                                            ' units plus half the column width past its insertion
                                            ' X, at the water depth times exaggeration below its
                                            ' top. For example, width 1.5, depth 3 and
                                            ' exaggeration 10 put the marker at X+2.75 and Y−30.
                                            insertpoint = New Point3d(bl.X + 2 + (horizontalBoreSize / 2), bl.Y - (bh.boreWater * vexag), 0)
                                            If bh.boreWater IsNot Nothing Then

                                                ' Each marker definition is copied from the
                                                ' geotechnical library before the marker is inserted
                                                ' at half scale.
                                                If CopyBlockToLocal(My.Settings.Water0hour, My.Settings.GeotechBlockLibrary) Then
                                                    InsertBlock(insertpoint, My.Settings.Water0hour, My.Settings.SectionBlockLayer, New Scale3d(0.5), ids)
                                                End If


                                            End If

                                            If bh.bore24Water IsNot Nothing Then

                                                If CopyBlockToLocal(My.Settings.Water24hour, My.Settings.GeotechBlockLibrary) Then
                                                    insertpoint = New Point3d(bl.X + 2 + (horizontalBoreSize / 2), bl.Y - (bh.bore24Water * vexag), 0)
                                                    InsertBlock(insertpoint, My.Settings.Water24hour, My.Settings.SectionBlockLayer, New Scale3d(0.5), ids)
                                                    ' boreStationLabel is still empty at this point,
                                                    ' because it is built further down. Only the 24-hour
                                                    ' water date is drawn, 2 units to the right of the
                                                    ' marker.
                                                    If showBoreInfo Then
                                                        Dim textleftIP As Point3d = New Point3d(insertpoint.X + 2, insertpoint.Y, insertpoint.Z)
                                                        InsertBoringTextInformation(textleftIP, textleftIP, boreStationLabel, bh.bore24WaterDate, AttachmentPoint.MiddleLeft, baseTextSize, ids)
                                                    End If
                                                End If

                                            End If
                                            ' Inserts the column. The soil names become its
                                            ' attribute values, and the thickness list drives the
                                            ' stratum dynamic properties.
                                            InsertDynamicBlockMSWithAttributes(bl, My.Settings.SectionBlockName, 1.0, My.Settings.SectionBlockLayer, arratStr, arratCust, ids, baseTextSize, horizontalBoreSize)

                                            If showBoreInfo Then


                                                'build header info string
                                                Dim headerinfo As New List(Of String)
                                                If bh.boreLabel <> "" Then
                                                    headerinfo.Add(bh.boreLabel)
                                                End If
                                                If bh.boreStationLabel.ToString <> "" Then
                                                    headerinfo.Add(bh.boreStationLabel & " " & bh.boreOffset)
                                                End If
                                                If bh.boreDate <> "" Then
                                                    headerinfo.Add(bh.boreDate)
                                                End If
                                                For Each str As String In headerinfo
                                                    boreStationLabel = boreStationLabel & str & vbNewLine
                                                Next
                                                If boreStationLabel <> "" Then
                                                    boreStationLabel = vbNewLine & boreStationLabel
                                                    Dim textrightIP As Point3d = New Point3d(bl.X, bl.Y - (heightofbore * vexag), bl.Z)
                                                    InsertBoringTextInformation(textrightIP, bl, boreStationLabel, bh.boreHeaderTest, AttachmentPoint.TopLeft, baseTextSize, ids)

                                                End If

                                            End If


                                        Next

                                    Next
                                End If
                                Next

                        Next
                        End If

                    If creatGraphicGroup Then
                        ' Groups every object collected in this run, including water markers and
                        ' texts, under the next free name starting "PELTELINBoreView".
                        CreateGroup("PELTELINBoreView", ids)
                    End If
                    Cursor.Current = Cursors.Default
                    Trans.Commit()
                End Using
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' The cursor is reset both here and after the Try. Exception types other than the
            ' AutoCAD runtime exception are not caught here and propagate to the command.
            Cursor.Current = Cursors.Default
            MsgBox("Section graphics were not created: " & ex.Message, MsgBoxStyle.Critical)
        End Try
        Cursor.Current = Cursors.Default
    End Sub


    ''' <summary>
    ''' Returns the bores whose station lies within infront before, or within behind after, the
    ''' given station, in bore list order. Both limits are inclusive, and a bore exactly at the
    ''' station matches through the first branch.
    ''' </summary>
    Private Function getBoreholesAtStationByDistance(ByVal station As Double, ByVal infront As Double, ByVal behind As Double, ByVal boreData As BoreHoleData) As List(Of boreHole)
        Dim boreholesAtStation As New List(Of boreHole)
        For Each bh As boreHole In boreData.boreHoleList
            ' infront applies before the station and behind after it. Station 100 with infront 5
            ' and behind 10 picks bores from 95 to 110.
            If bh.boreStation <= station AndAlso station - bh.boreStation <= infront Then
                boreholesAtStation.Add(bh)
            ElseIf bh.boreStation > station AndAlso bh.boreStation - station <= behind Then
                boreholesAtStation.Add(bh)

            End If
        Next
        Return boreholesAtStation
    End Function

    ''' <summary>
    ''' Windows are percentages of the spacing to the neighbouring sample lines. With current 100,
    ''' previous 80, next 150, infront 50 and behind 20, the back window is 20 × 50 × 0.01 = 10 and
    ''' the forward window is 50 × 20 × 0.01 = 10, so bores from 90 to 110 are returned.
    ''' </summary>
    Private Function getBoreholesAtStationByPercentage(ByVal currStation As Double, ByVal prevStation As Double, ByVal nextStation As Double, ByVal infront As Double, ByVal behind As Double, ByVal boreData As BoreHoleData) As List(Of boreHole)
        Dim boreholesAtStation As New List(Of boreHole)

        Dim prevDistance As Double
        Dim nextDistance As Double
        prevDistance = Math.Abs(currStation - prevStation) * infront * 0.01
        nextDistance = Math.Abs(nextStation - currStation) * behind * 0.01

        For Each bh As boreHole In boreData.boreHoleList
            ' The previous window applies before the station and the next window after it. A bore
            ' can match several sample lines and is then drawn at each of them.
            If bh.boreStation <= currStation AndAlso currStation - bh.boreStation <= prevDistance Then
                boreholesAtStation.Add(bh)
            ElseIf bh.boreStation > currStation AndAlso bh.boreStation - currStation <= nextDistance Then
                boreholesAtStation.Add(bh)

            End If
        Next
        Return boreholesAtStation
    End Function

    ''' <summary>
    ''' Places a plan block at each bore's position on the bore alignment, with the bore label as
    ''' its only attribute value. The point comes from surface sampling, so the block's Z is the
    ''' surface elevation. Bores off the surface or outside the station range stay at NaN and are
    ''' skipped without an error row. Nothing is drawn if the plan block cannot be copied from the
    ''' library.
    ''' </summary>
    Private Sub addPlanPoints(ByVal oAlignment As Alignment, ByVal oSurface As Surface, ByVal CreateGraphicGroup As Boolean, ByVal boreData As BoreHoleData)
        'create group
        Dim ids As ObjectIdCollection = New ObjectIdCollection

        If CopyBlockToLocal(My.Settings.PlanBlockName, My.Settings.BoreHoleBlockLibrary) Then

            Dim dpoint3d As New Point3d

            For Each bh As boreHole In boreData.boreHoleList
                dpoint3d = New Point3d(Double.NaN, Double.NaN, Double.NaN)
                CalcLocationOnSurface(oSurface, oAlignment, bh.boreStation, bh.boreOffset, dpoint3d)
                If Double.IsNaN(dpoint3d.Z) Then Continue For
                Dim attTags As New ArrayList
                attTags.Add(bh.boreLabel)

                InsertBlockMSWithAttributes(dpoint3d, My.Settings.PlanBlockName, 1.0, My.Settings.PlanBlockLayer, attTags, ids)

            Next

            If CreateGraphicGroup Then
                CreateGroup("PELTELINBorePlan", ids)
            End If
        End If


    End Sub


    ''' <summary>
    ''' Adds every surface name to the surface combo box and selects the first one. Returning False
    ''' when the drawing has no surfaces makes the command stop with a message.
    ''' </summary>
    Private Function populateSurfaceList(ByRef frm As frmMain1) As Boolean

        Dim acDoc As Document
        Dim acCurDb As Database
        Dim col As ObjectIdCollection


        Dim acDocMgr As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        acDoc = acDocMgr.MdiActiveDocument
        acCurDb = acDoc.Database

        m_doc = CivilApplication.ActiveDocument

        ' Start a transaction
        Using m_trans As Transaction = acCurDb.TransactionManager.StartTransaction()
            col = m_doc.GetSurfaceIds

            For Each ActualID As ObjectId In col
                Dim astandID As ObjectId
                Dim curSurface As Autodesk.Civil.DatabaseServices.Surface = m_trans.GetObject(ActualID, OpenMode.ForRead)
                Dim alignmentName As String = curSurface.Name


                frm.comboBoxSurface.Items.Add(alignmentName)

            Next
        End Using

        If frm.comboBoxSurface.Items.Count > 0 Then
            frm.comboBoxSurface.SelectedIndex = 0
            Return True
        Else
            Return False
        End If


    End Function

#Region "Util"

    ''' <summary>
    ''' Caches the active drawing's database, editor and Civil document in the class fields.
    ''' </summary>
    Public Sub GetCivilObject()
        'get civil objects
        Dim acDoc As Document
        Dim acCurDb As Database
        Dim acCurEd As Editor

        Dim acDocMgr As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        acDoc = acDocMgr.MdiActiveDocument
        acCurDb = acDoc.Database
        acCurEd = acDoc.Editor

        m_Database = acCurDb
        m_Editor = acCurEd
        m_doc = CivilApplication.ActiveDocument
    End Sub

    ''' <summary>
    ''' Converts a station and offset on the alignment to plan X and Y, samples the surface there,
    ''' and returns X, Y and elevation through elevationOnSurface. When the station is outside the
    ''' alignment's range, or the point is off the surface, it writes an information event through
    ''' the Civil COM application named by the AeccVersion setting and leaves elevationOnSurface
    ''' unchanged. Other exceptions propagate to the caller.
    ''' </summary>
    Public Sub CalcLocationOnSurface(ByVal oSurface As Surface, ByVal oAlignment As Alignment, ByVal stationOnAlignment As Double, ByVal offsetToAlignment As Double, ByRef elevationOnSurface As Point3d)
        ' Check Offsets
        ' Check Station

        Dim SurfaceID As ObjectId

        SurfaceID = oSurface.Id

        Dim AlignmentID As ObjectId

        AlignmentID = oAlignment.Id

        Dim AeccVersion As String = My.Settings.AeccVersion

        Dim thisSurface As Surface

        Dim myAlignment As Alignment

        Dim dbTransAction As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction

        Using dbTransAction


            ' Reopens the surface and alignment by ObjectId in a transaction of its own on the
            ' working database. Nothing is written, so the transaction ends without a commit.
            thisSurface = DirectCast(dbTransAction.GetObject(SurfaceID, OpenMode.ForRead, False, False), Surface)
            myAlignment = DirectCast(dbTransAction.GetObject(AlignmentID, OpenMode.ForRead, False, False), Alignment)

            ' Both range limits are inclusive. With starting station 0 and ending station 500,
            ' station 500 is sampled and 500.01 is logged.
            If stationOnAlignment >= oAlignment.StartingStation AndAlso stationOnAlignment <= oAlignment.EndingStation Then

                Dim dNorthing As Double
                Dim dEasting As Double
                myAlignment.PointLocation(stationOnAlignment, offsetToAlignment, dNorthing, dEasting)
                Try
                    ' FindElevationAtXY throws PointNotOnEntityException when the point lies
                    ' outside the surface, and only that exception is turned into a logged event.
                    Dim dElevation As Double = thisSurface.FindElevationAtXY(dNorthing, dEasting)
                    elevationOnSurface = New Autodesk.AutoCAD.Geometry.Point3d(dNorthing, dEasting, dElevation)
                Catch ex As Autodesk.Civil.PointNotOnEntityException

                    ' Late-bound COM call. The ProgID from settings selects the Civil application
                    ' object whose active document database records the event.
                    Dim aecc As Object = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.
                         GetInterfaceObject(AeccVersion)
                    Dim app As Object = aecc.ActiveDocument

                    app.Database.AddEvent(AeccEventMessageType.aeccEventMessageInformation, "PELTELINBoreHole", "Station: " & stationOnAlignment & " offset: " & offsetToAlignment & "' not on surface: " & thisSurface.Name)
                    ' Post a command prompt message. this need be the active document to write to the command prompt.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Informational messages written to Event View" & vbNewLine)
                End Try
            Else
                Dim aecc As Object = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.
                         GetInterfaceObject(AeccVersion)
                Dim app As Object = aecc.ActiveDocument

                app.Database.AddEvent(AeccEventMessageType.aeccEventMessageInformation, "PELTELINBoreHole", "Station: " & stationOnAlignment & " is not within station range: " & oAlignment.StartingStation.ToString & " - " & oAlignment.EndingStation.ToString)

            End If
        End Using

    End Sub
    ''' <summary>
    ''' Message severities passed to the COM AddEvent call. Only the information level is used in
    ''' this class.
    ''' </summary>
    Public Enum AeccEventMessageType
        'Information message:
        aeccEventMessageInformation = 1

        'Warning message:
        aeccEventMessageWarning = 2

        'Serious error message:
        aeccEventMessageError = 3
    End Enum

    ''' <summary>
    ''' Copies the given Block Instance locally.
    ''' </summary>
    ''' <param name="Block">The Block name to be copied locally</param>
    ''' <param name="BlockLibrary">The Dwg path of the block library.</param>
    ''' <remarks></remarks>
    Public Function CopyBlockToLocal(ByVal Block As String, ByVal BlockLibrary As String) As Boolean

        Debug.WriteLine("Current scope is " & System.Reflection.MethodBase.GetCurrentMethod().Name)

        Try
            ' Start with some simple checks to see if we have a valid name

            Dim dbFileName As String = BlockLibrary
            Dim fullDbFilePath As String
            Dim tempPath As String

            If (BlockLibrary.IndexOf("\") < 0 And BlockLibrary.IndexOf("/") < 0) Then
                'Assume we have just  a filename and look for the drawing file in the .addin folder
                tempPath = New DirectoryInfo(Path.Combine(My.Application.Info.DirectoryPath, "..\..\")).FullName
                fullDbFilePath = tempPath & "Data\Blocks\" & dbFileName
            Else
                'drawing is fully qualified or relative to the current working directory
                fullDbFilePath = dbFileName
            End If

            Dim dwgFile As New FileInfo(fullDbFilePath)
            If dwgFile.Exists Then

                'Library exists... continue

                Using sourceDb As New Database(False, True)

                    ' The source drawing is read into a separate database with no document
                    ' attached and opened for shared reading.
                    sourceDb.ReadDwgFile(fullDbFilePath, FileShare.Read, True, "")

                    Dim docs As DocumentCollection = Application.DocumentManager
                    Dim localDb As Database = docs.MdiActiveDocument.Database

                    Using lock As DocumentLock = docs.MdiActiveDocument.LockDocument
                        Dim ids As New ObjectIdCollection

                        Dim sourceTMgr = sourceDb.TransactionManager
                        Using tr As Transaction = sourceTMgr.StartTransaction()
                            Try
                                'Get the Block Table and check if Block is defined in the library.
                                Dim bt As BlockTable = sourceTMgr.GetObject(sourceDb.BlockTableId, OpenMode.ForRead, False)
                                If bt.Has(Block) Then
                                    Dim btrId As ObjectId = bt(Block)
                                    Dim map As New IdMapping

                                    ids.Add(btrId)
                                    'Do the copy...
                                    sourceDb.WblockCloneObjects(ids, localDb.BlockTableId, map, DuplicateRecordCloning.Replace, False)
                                    Debug.WriteLine("Copied Block named, " & Block & " in " & fullDbFilePath & " locally.")
                                    Return True
                                End If
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                Debug.WriteLine(ex.Message)
                            Catch ex As System.Exception
                                Debug.WriteLine(ex.Message)
                            Finally
                                'Make sure that we keep the Drawing Database tidy
                                tr.Commit()
                            End Try
                        End Using
                    End Using

                End Using
            Else
                MsgBox("Block library file: " & fullDbFilePath & " does not exist as specified in configuration." & vbNewLine & "Processing stopped", MsgBoxStyle.Critical)
                Return False
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Debug.WriteLine(ex.Message)
        Catch ex As System.Exception
            Debug.WriteLine(ex.Message)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Adds up to two MText entities to model space and records their ids. The body text is always
    ''' attached middle-left and shifted down half its height from insertPt. The header text uses
    ''' the given attachment and is shifted up half its actual height from headerPt. Empty strings
    ''' are skipped, and when neither text is added the transaction ends without a commit.
    ''' </summary>
    Public Sub InsertBoringTextInformation(ByVal insertPt As Point3d, ByVal headerPt As Point3d, ByVal boreText As String, boreHeaderText As String, ByVal attachPoint As AttachmentPoint, ByVal baseTextSize As Double, ByRef ids As ObjectIdCollection)


        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument


        Dim boreHoleText As MText = New MText()
        Dim boreHoleHeaderText As MText = New MText()

        Dim bIsInserted As Boolean = False
        Using docloc As DocumentLock = doc.LockDocument
            Using tr As Transaction = db.TransactionManager.StartTransaction

                ' Opening the block table through its id uses the transaction just started, the
                ' top one, for the read.
                Dim bt As BlockTable = CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
                Dim msId As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim ocm As ObjectContextManager
                ocm = db.ObjectContextManager
                Dim occ As ObjectContextCollection
                occ = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES")

                ' If the TextGeotech layer or the PELTELIN text style cannot be set, the error is
                ' ignored and the default is kept.
                Try
                    boreHoleText.Layer = "TextGeotech"
                    boreHoleHeaderText.Layer = "TextGeotech"
                Catch ex As Autodesk.AutoCAD.Runtime.Exception

                End Try
                Try
                    Dim txtstyleTable As TextStyleTable = CType(tr.GetObject(doc.Database.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
                    boreHoleText.TextStyleId = txtstyleTable("PELTELIN")
                    boreHoleHeaderText.TextStyleId = txtstyleTable("PELTELIN")
                Catch ex As Autodesk.AutoCAD.Runtime.Exception

                End Try

                If boreText <> "" Then
                    boreHoleText.Contents = boreText
                    boreHoleText.Attachment = AttachmentPoint.MiddleLeft
                    ' Each text receives the drawing's current annotation scale context.
                    boreHoleText.AddContext(occ.CurrentContext)

                    Dim textLoc As Point3d = New Point3d(insertPt.X, insertPt.Y - boreHoleText.Height / 2, insertPt.Z)
                    boreHoleText.Location = textLoc
                    ' Colour index 256 means ByLayer, so the text takes the colour of the
                    ' TextGeotech layer when that layer was applied.
                    boreHoleText.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByAci, 256)
                    boreHoleText.LineWeight = LineWeight.ByLineWeightDefault
                    boreHoleText.Linetype = "ByLayer"

                    msId.AppendEntity(boreHoleText)
                    ids.Add(boreHoleText.ObjectId)
                    tr.AddNewlyCreatedDBObject(boreHoleText, True)

                    bIsInserted = True

                End If


                If boreHeaderText <> "" Then


                    boreHoleHeaderText.Contents = boreHeaderText
                    boreHoleHeaderText.Attachment = attachPoint
                    boreHoleHeaderText.AddContext(occ.CurrentContext)

                    Dim textLoc As Point3d = New Point3d(headerPt.X, headerPt.Y + boreHoleHeaderText.ActualHeight / 2, headerPt.Z)
                    boreHoleHeaderText.Location = textLoc
                    boreHoleHeaderText.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByAci, 256)
                    boreHoleHeaderText.LineWeight = LineWeight.ByLineWeightDefault
                    boreHoleHeaderText.Linetype = "ByLayer"
                    msId.AppendEntity(boreHoleHeaderText)
                    ids.Add(boreHoleHeaderText.ObjectId)
                    tr.AddNewlyCreatedDBObject(boreHoleHeaderText, True)

                    bIsInserted = True

                End If


                If bIsInserted Then
                    tr.Commit()
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Formats a station as hundreds plus remainder. For example, 1234.567 rounds to 1234.57 and
    ''' becomes "12+34.57". A whole value such as 1234 first gains ".00", giving "12+34.00". The
    ''' plus sign is inserted two characters before the decimal point.
    ''' </summary>
    Public Function formatStationString(ByVal station As Double) As String
        Dim result As String = Math.Round(station, 2).ToString
        Dim ntemp As Integer = result.IndexOf(".")
        If ntemp = -1 Then
            result = result & ".00"
        End If
        ntemp = result.IndexOf(".")
        result = result.Insert(ntemp - 2, "+")

        Return result
    End Function

    ''' <summary>
    ''' Inserts a reference to a definition already in the drawing and records its id. When the
    ''' definition is missing, nothing happens and nothing is committed. Attribute values are taken
    ''' in order from arrAttrValues and trimmed, and attributes beyond the list get "". The layer
    ''' falls back to "0" when strLayerName does not exist.
    ''' </summary>
    Public Sub InsertBlockMSWithAttributes(ByVal pntInsert As Point3d, ByVal strBlockName As String, ByVal dScale As Double, ByVal strLayerName As String, ByVal arrAttrValues As ArrayList, ByRef objids As ObjectIdCollection)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument

        Using doc.LockDocument()

            Using tr As Transaction = db.TransactionManager.StartTransaction()

                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                Dim objbtr As BlockTableRecord


                If bt.Has(strBlockName) Then

                    ms.UpgradeOpen()
                    objbtr = tr.GetObject(bt(strBlockName), OpenMode.ForRead)


                    Dim objbr As BlockReference = New BlockReference(pntInsert, objbtr.ObjectId)


                    ms.AppendEntity(objbr)
                    tr.AddNewlyCreatedDBObject(objbr, True)

                    'And add the ObjectId too!
                    objids.Add(objbr.ObjectId)

                    ' Gives the reference the drawing's current annotation scale context when its
                    ' definition's annotative state compares equal to False.
                    If objbtr.Annotative = False Then
                        Dim ocm As ObjectContextManager
                        ocm = db.ObjectContextManager
                        Dim occ As ObjectContextCollection
                        occ = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES")
                        objbr.AddContext(occ.CurrentContext)
                    End If

                    If Not arrAttrValues Is Nothing Then


                        'Add all attributes present in ArrayList. if ArrayList has less values than number of attributes
                        'then pad with blank string values.

                        Dim nCounter As Integer = 0
                        ' Walks the definition's entities in stored order. Only attribute
                        ' definitions take a value, so the nth attribute definition receives the
                        ' nth list item.
                        For Each objAtrId As ObjectId In objbtr
                            Dim objEnt As Entity = CType(objAtrId.GetObject(OpenMode.ForRead), Entity)
                            If TypeOf (objEnt) Is AttributeDefinition Then
                                objEnt.UpgradeOpen()
                                Dim oAtDef As AttributeDefinition = CType(objEnt, AttributeDefinition)
                                Dim oAtRef As AttributeReference = New AttributeReference()
                                oAtRef.SetAttributeFromBlock(oAtDef, objbr.BlockTransform)
                                If arrAttrValues.Count - 1 >= nCounter Then
                                    oAtRef.TextString = arrAttrValues.Item(nCounter).ToString.Trim
                                Else
                                    oAtRef.TextString = ""
                                End If

                                objbr.AttributeCollection.AppendAttribute(oAtRef)
                                tr.AddNewlyCreatedDBObject(oAtRef, True)
                                nCounter = nCounter + 1
                            End If
                        Next
                    End If

                    If LayerExists(strLayerName) Then
                        objbr.Layer = strLayerName
                    Else
                        objbr.Layer = "0"
                    End If


                    tr.Commit()
                End If

            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Inserts a dynamic block reference, fills its attributes like InsertBlockMSWithAttributes,
    ''' and sets its dynamic properties from customProps. Index i−1 feeds stratum_i, index 10 feeds
    ''' water_level and index 11 feeds water24_level, so customProps needs twelve entries when the
    ''' block has those properties. Property names are matched ignoring case. txt_offset is set to
    ''' 0.1, and overall_width is set to horizontalBoreSize.
    ''' </summary>
    Public Sub InsertDynamicBlockMSWithAttributes(ByVal pntInsert As Point3d, ByVal strBlockName As String, ByVal dScale As Double, ByVal strLayerName As String, ByVal arrAttrValues As ArrayList, ByVal customProps As ArrayList, ByRef objids As ObjectIdCollection, ByRef baseTextSize As Double, ByVal horizontalBoreSize As Double)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument

        Using doc.LockDocument()

            Using tr As Transaction = db.TransactionManager.StartTransaction()

                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                Dim objbtr As BlockTableRecord


                If bt.Has(strBlockName) Then

                    ms.UpgradeOpen()
                    objbtr = tr.GetObject(bt(strBlockName), OpenMode.ForRead)


                    Dim objbr As BlockReference = New BlockReference(pntInsert, objbtr.ObjectId)
                    ms.AppendEntity(objbr)

                    SetBlockTextSize(objbtr, tr, baseTextSize)

                    tr.AddNewlyCreatedDBObject(objbr, True)

                    'And add the ObjectId too!
                    objids.Add(objbr.ObjectId)
                    Dim propCollec As DynamicBlockReferencePropertyCollection
                    propCollec = objbr.DynamicBlockReferencePropertyCollection
                    ' Dynamic properties are available only after the reference is in the
                    ' database. For example, customProps(0) = 20 sets stratum_1 to 20.0, and a
                    ' zero entry is written as 0.0.
                    For Each prop As DynamicBlockReferenceProperty In propCollec


                        If prop.PropertyName.ToLower = "stratum_1" Then
                            If customProps(0) <> 0 Then
                                prop.Value = CType(customProps(0), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_2" Then
                            If customProps(1) <> 0 Then
                                prop.Value = CType(customProps(1), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_3" Then
                            If customProps(2) <> 0 Then
                                prop.Value = CType(customProps(2), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_4" Then
                            If customProps(3) <> 0 Then
                                prop.Value = CType(customProps(3), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_5" Then
                            If customProps(4) <> 0 Then
                                prop.Value = CType(customProps(4), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_6" Then
                            If customProps(5) <> 0 Then
                                prop.Value = CType(customProps(5), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_7" Then
                            If customProps(6) <> 0 Then
                                prop.Value = CType(customProps(6), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_8" Then
                            If customProps(7) <> 0 Then
                                prop.Value = CType(customProps(7), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_9" Then
                            If customProps(8) <> 0 Then
                                prop.Value = CType(customProps(8), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "stratum_10" Then
                            If customProps(9) <> 0 Then
                                prop.Value = CType(customProps(9), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "water_level" Then
                            If customProps(10) <> 0 Then
                                prop.Value = CType(customProps(10), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "water24_level" Then
                            If customProps(11) <> 0 Then
                                prop.Value = CType(customProps(11), Double)
                            Else
                                prop.Value = Double.Parse("0")
                            End If
                        End If
                        If prop.PropertyName.ToLower = "txt_offset" Then

                            prop.Value = 0.1
                        End If
                        ' overall_width carries the horizontal bore scale from the dialog, 1.5 by
                        ' default, which also sets the marker offset used in addSectionPoints.
                        If prop.PropertyName.ToLower = "overall_width" Then

                            prop.Value = horizontalBoreSize
                        End If

                    Next


                    If objbtr.Annotative = False Then
                        Dim ocm As ObjectContextManager
                        ocm = db.ObjectContextManager
                        Dim occ As ObjectContextCollection
                        occ = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES")
                        objbr.AddContext(occ.CurrentContext)
                    End If

                    If Not arrAttrValues Is Nothing Then


                        'Add all attributes present in ArrayList. if ArrayList has less values than number of attributes
                        'then pad with blank string values.

                        Dim nCounter As Integer = 0
                        For Each objAtrId As ObjectId In objbtr
                            Dim objEnt As Entity = CType(objAtrId.GetObject(OpenMode.ForRead), Entity)
                            If TypeOf (objEnt) Is AttributeDefinition Then
                                objEnt.UpgradeOpen()
                                Dim oAtDef As AttributeDefinition = CType(objEnt, AttributeDefinition)
                                Dim oAtRef As AttributeReference = New AttributeReference()
                                oAtRef.SetAttributeFromBlock(oAtDef, objbr.BlockTransform)
                                If arrAttrValues.Count - 1 >= nCounter Then
                                    oAtRef.TextString = arrAttrValues.Item(nCounter).ToString.Trim
                                Else
                                    oAtRef.TextString = ""
                                End If

                                objbr.AttributeCollection.AppendAttribute(oAtRef)
                                tr.AddNewlyCreatedDBObject(oAtRef, True)
                                nCounter = nCounter + 1
                            End If
                        Next
                    End If

                    If LayerExists(strLayerName) Then
                        objbr.Layer = strLayerName
                    Else
                        objbr.Layer = "0"
                    End If


                    tr.Commit()
                End If

            End Using
        End Using
    End Sub

    Public Sub SetBlockTextSize(ByRef btr As BlockTableRecord, ByRef tr As Transaction, ByVal basetextsize As Double)

    End Sub

    ''' <summary>
    ''' Inserts a reference with the given scale and no attributes, on strLayerName or on layer "0"
    ''' when that layer is missing, and records its id. A missing definition is skipped without a
    ''' commit.
    ''' </summary>
    Public Sub InsertBlock(ByVal pntInsert As Point3d, ByVal strBlockName As String, ByVal strLayerName As String, ByVal scale As Scale3d, ByRef objids As ObjectIdCollection)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument

        Using doc.LockDocument()

            Using tr As Transaction = db.TransactionManager.StartTransaction()

                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                Dim defbtr As BlockTableRecord

                If bt.Has(strBlockName) Then

                    ms.UpgradeOpen()

                    defbtr = tr.GetObject(bt(strBlockName), OpenMode.ForRead)

                    'Create a new blockref object for this
                    Dim objbr As BlockReference = New BlockReference(pntInsert, defbtr.ObjectId)
                    objbr.ScaleFactors = scale
                    ms.AppendEntity(objbr)
                    tr.AddNewlyCreatedDBObject(objbr, True)


                    'And add the ObjectId too!
                    objids.Add(objbr.ObjectId)

                    If defbtr.Annotative = False Then
                        Dim ocm As ObjectContextManager
                        ocm = db.ObjectContextManager
                        Dim occ As ObjectContextCollection
                        occ = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES")
                        objbr.AddContext(occ.CurrentContext)
                    End If

                    If LayerExists(strLayerName) Then
                        objbr.Layer = strLayerName
                    Else
                        objbr.Layer = "0"
                    End If


                    tr.Commit()
                End If

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Looks the name up in the working database's layer table inside a short read-only
    ''' transaction. The Return statements leave the Using block, which disposes that transaction.
    ''' </summary>
    Private Function LayerExists(ByVal layerName As String) As Boolean
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim layerTable As LayerTable
            layerTable = tr.GetObject(db.LayerTableId,
                                      OpenMode.ForRead)

            If layerTable.Has(layerName) = True Then
                Return True
            End If
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Creates an AutoCAD Group
    ''' </summary>
    ''' <param name="groupnamebase">base name of the group</param>
    ''' <param name="ids">list of ids to add to the group</param>
    ''' <remarks></remarks>
    Public Sub CreateGroup(ByVal groupnamebase As String, ByVal ids As ObjectIdCollection)

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor


        Using docloc As DocumentLock = doc.LockDocument
            With db
                Dim tr As Transaction = db.TransactionManager.StartTransaction
                Using tr
                    Dim groupDic As DBDictionary =
                    tr.GetObject(db.GroupDictionaryId, OpenMode.ForRead)
                    Dim cnt As Integer = 1
                    Dim bRename As Boolean = True
                    Dim groupname As String = ""

                    ' Tries base1, base2 and so on. For example, if "PELTELINBoreView1" already
                    ' exists, the next run uses "PELTELINBoreView2". A name that fails validation
                    ' throws, leaves bRename unchanged, and the counter moves on.
                    While (bRename = True)
                        groupname = groupnamebase & cnt.ToString

                        Try
                            'Check to see if name already exists in group dictionary
                            SymbolUtilityServices.ValidateSymbolName(groupname, False)

                            If groupDic.Contains(groupname) = True Then
                                bRename = True
                            Else
                                bRename = False
                            End If
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception

                        End Try
                        cnt += 1
                    End While


                    'At this point we have selected entities and have a new group name
                    Dim newGroup As Group =
                    New Group("Test group", True)
                    groupDic.UpgradeOpen()
                    Dim groupId As ObjectId =
                        groupDic.SetAt(groupname, newGroup)
                    tr.AddNewlyCreatedDBObject(newGroup, True)

                    Dim groupbt As BlockTable
                    groupbt = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                    Dim groupbtr As BlockTableRecord
                    groupbtr = tr.GetObject(groupbt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                    ' Adds all ids at position 0 of the new group, after the group has been stored
                    ' in the dictionary and registered with the transaction.
                    newGroup.InsertAt(0, ids)
                    tr.Commit()

                End Using
            End With


        End Using


    End Sub
#End Region

#Region "Station Conversions"
    ''' <summary>
    ''' Rewrites each bore's station from station-equation form to raw station. Alignments without
    ''' equations return at once. A bore that falls in region k &gt; 0 becomes the raw back station
    ''' of equation k−1 plus its distance from that equation's ahead station. For example, with one
    ''' equation (back 1000, ahead 2000, raw back 1000), station 2050 becomes 1050, and station 900
    ''' stays unchanged.
    ''' </summary>
    Public Function ConvertStationsToRawStations(ByVal Align As Alignment, ByRef boreData As BoreHoleData) As Boolean

        If Align.StationEquations.Count = 0 Then Return True

        Dim StationEquationRegionList As New List(Of StationEquationRegion)()
        GenerateStationRegions(Align, StationEquationRegionList)

        For Each bh As boreHole In boreData.boreHoleList
            ' Counts the regions passed over, so after the loop it is the index of the region
            ' containing the station.
            Dim iRegionIndex As Integer = 0 'start with the first region
            For Each StationRegion As StationEquationRegion In StationEquationRegionList
                ' The region end is exclusive, so a station equal to one region's end is counted
                ' in the next region. The last region also takes stations at or beyond its end.
                If bh.boreStation >= StationRegion.StationBegin And (bh.boreStation < StationRegion.StationEnd Or iRegionIndex = StationEquationRegionList.Count - 1) Then
                    'we found the region
                    Exit For
                Else
                    iRegionIndex += 1
                End If
            Next
            If iRegionIndex > 0 Then
                'modify station
                bh.boreStation = Align.StationEquations.Item(iRegionIndex - 1).RawStationBack + Math.Abs(bh.boreStation - Align.StationEquations.Item(iRegionIndex - 1).StationAhead)
            End If
        Next


    End Function
    ''' <summary>
    ''' Builds one region per stretch between station equations, n equations giving n+1 regions,
    ''' appended to the caller's list in alignment order. For example, two equations give [start,
    ''' back0), [ahead0, back1) and [ahead1, end with equations]. An alignment without equations
    ''' adds nothing.
    ''' </summary>
    Public Sub GenerateStationRegions(ByVal Align As Alignment, ByRef StationEquationRegionList As List(Of StationEquationRegion))
        Dim seqs As StationEquationCollection = Align.StationEquations
        If seqs.Count > 0 Then
            'first region
            Dim iCount As Integer = 0
            Dim iLastIX As Integer = seqs.Count
            ' The loop bound includes seqs.Count, which produces the final region that runs to the
            ' alignment's ending station with equations.
            For iCount = 0 To iLastIX
                Dim rgn As StationEquationRegion = Nothing
                If iCount = 0 Then
                    'first region
                    rgn = New StationEquationRegion(Align.StartingStation, seqs.Item(0).StationBack)
                ElseIf iCount < seqs.Count Then
                    'intermediate region
                    rgn = New StationEquationRegion(seqs.Item(iCount - 1).StationAhead, seqs.Item(iCount).StationBack)
                ElseIf iCount = seqs.Count Then
                    'last region
                    rgn = New StationEquationRegion(seqs.Item(iCount - 1).StationAhead, Align.EndingStationWithEquations)
                End If
                StationEquationRegionList.Add(rgn)
            Next
        End If
    End Sub
#End Region

End Class
