' Provides a Civil 3D dialog that edits a multi-line pattern, a list of sublines each with an
' offset, and draws it between a begin and an end point on a picked curve or alignment. The build
' symbols D2025 or D2026 pick which Application namespace is imported; the rest of the file is
' shared. Load must run first, because it creates the shared MLine and AppVars that every handler
' reads. Each begin and end text box shows a station or coordinates, and its Tag carries the
' Point3d that Draw actually uses. Document-manager events call CleanUpDoc and SoftReset, so
' temporary entities and the selection are dropped when the drawing changes.
#If (D2025 Or D2026) Then
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
#Else
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
#End If

Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports Autodesk.AutoCAD.Geometry
Imports System.Linq

''' <summary>
''' Shared fields hold the pattern and selection state, so they outlive any one instance of the form
''' and must be reset by hand on close or when the document changes.
''' </summary>
Public Class formMLine
    ''' <summary>
    ''' AppVars.CurveEntity is the entity the begin and end points are snapped to, and
    ''' AppVars.ExternalCollection lists the ObjectIds that CleanUpDoc erases.
    ''' </summary>
    Public Shared AppVars As classApplication
    Public Shared MLine As classMLine = Nothing
    ''' <summary>
    ''' When selAlignment is set, the begin and end boxes show stations. When it is Nothing, they
    ''' show X, Y, Z coordinates.
    ''' </summary>
    Public Shared selAlignment As Alignment = Nothing
    ''' <summary>
    ''' Receives the combo box's SelectedValue when Draw runs, which can be the "None" entry.
    ''' </summary>
    Public Shared assAlignment As String = Nothing
    ''' <summary>
    ''' Holds the base title with the assembly version, so New, Save and Open can rebuild the
    ''' caption without repeating the pattern name.
    ''' </summary>
    Private defaultFormText As String = Nothing

    Private Sub formMLine_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            defaultFormText = $"{Me.Text} - {System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString}"
            Me.Text = defaultFormText

            ' Both objects must exist before any button or document event fires.
            ' ExternalCollection starts as an empty list, so CleanUpDoc has something to check.
            MLine = New classMLine("MLine")
            AppVars = New classApplication
            AppVars.ExternalCollection = New List(Of ObjectId)

            FillAssociatedAlignmentDropDownList()

            ' These handlers stay attached to the application-wide DocumentManager until
            ' RemoveHandlers runs from FormClosing. Each AddHandler here needs its matching
            ' RemoveHandler there.
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentToBeDeactivated, AddressOf MonitorDoc_DocumentToBeDeactivated
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf MonitorDoc_DocumentToBeDestroyed
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentActivated, AddressOf MonitorDoc_DocumentActivated
        Catch
            System.Windows.MessageBox.Show("Error loading multi-line tool.")
        End Try
    End Sub

    Private Sub Doc_CommandCancelled(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        CleanUpDoc()
    End Sub

    Private Sub formMLine_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' Clears the shared flag on Commands when the window closes.
            MLineToolCore.MLineTool.Commands.IsWindowRunning = False

            ' These fields are Shared, so they must be nulled here or the next window would start
            ' with this window's alignment.
            selAlignment = Nothing
            assAlignment = Nothing

            ' Cleanup runs while the document handlers are still attached. The handlers are
            ' removed afterwards.
            CleanUpDoc()
            RemoveHandlers()
        Catch
            System.Windows.MessageBox.Show("Error closing the multi-line tool.")
        End Try
    End Sub

    Private Sub buttonSelectEntity_Click(sender As Object, e As EventArgs) Handles buttonSelectEntity.Click
        Try
            ' The form is hidden so the user can pick in the drawing. The Finally block shows it
            ' again on every path.
            Me.Hide()
            ' Erases the temporary entities and unhighlights the previous curve before a new pick
            ' replaces AppVars.CurveEntity.
            CleanUpDoc()

            ' Setting Text to Nothing fires TextChanged, which leaves Tag alone because there is
            ' no "+". So Tag is cleared explicitly, and a stale point cannot reach Draw.
            TextBoxBeginPoint.Text = Nothing
            Me.TextBoxBeginPoint.Tag = Nothing

            TextBoxEndPoint.Text = Nothing
            Me.TextBoxEndPoint.Tag = Nothing

            ' The label shows the returned name. The branches below then read selAlignment or
            ' AppVars.CurveEntity as they stand after the pick.
            Dim entityName As String = MLine.SelectEntity()
            labelSelectedEntity.Text = entityName
            Me.CheckBoxEraseEntity.Enabled = True

            If selAlignment IsNot Nothing Then
                ' The custom format puts a literal "+" among the integer digits, so 1234.5 shows
                ' as "12+34.5". Text is set before Tag, because the TextChanged handler sets Tag
                ' from the text, and the explicit assignment that follows must win.
                TextBoxBeginPoint.Text = $"{selAlignment.StartingStation.ToString("00+##.##")}"
                Me.TextBoxBeginPoint.Tag = selAlignment.StartPoint

                Me.TextBoxEndPoint.Text = $"{selAlignment.EndingStation.ToString("00+##.##")}"
                Me.TextBoxEndPoint.Tag = selAlignment.EndPoint
            Else
                ' With no alignment, the curve's own end points are shown rounded to two decimals,
                ' while Tag keeps the full-precision Point3d.
                If AppVars.CurveEntity IsNot Nothing Then
                    Dim startPnt As Point3d = AppVars.CurveEntity.StartPoint
                    Dim ePnt As Point3d = AppVars.CurveEntity.EndPoint

                    Dim xS As String = startPnt.X.ToString("0.##")
                    Dim yS As String = startPnt.Y.ToString("0.##")
                    Dim zS As String = startPnt.Z.ToString("0.##")
                    Dim textBeginPoint = $"({xS}, {yS}, {zS})"
                    TextBoxBeginPoint.Text = textBeginPoint
                    TextBoxBeginPoint.Tag = startPnt

                    Dim x As String = ePnt.X.ToString("0.##")
                    Dim y As String = ePnt.Y.ToString("0.##")
                    Dim z As String = ePnt.Z.ToString("0.##")
                    Dim textEndPoint = $"({x}, {y}, {z})"
                    TextBoxEndPoint.Text = textEndPoint
                    TextBoxEndPoint.Tag = ePnt
                End If
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Error Selecting Entity: " & ex.Message)
        Catch ex As System.Exception
            MessageBox.Show("Error Selecting Entity: " & ex.Message)
        Finally
            Me.Show()
        End Try
    End Sub

    ''' <summary>
    ''' Also handles the refresh button. The DataSource is nulled before Items.Clear, because a
    ''' data-bound combo box does not allow its Items to be cleared.
    ''' </summary>
    Private Sub FillAssociatedAlignmentDropDownList() Handles buttonRefreshAlignments.Click
        Try
            comboBoxAssociateAlignment.DataSource = Nothing
            comboBoxAssociateAlignment.Items.Clear()
            ' The list always starts with "None", so index 0 means no alignment. If the name
            ' lookup fails it returns Nothing, and the combo box is left empty.
            comboBoxAssociateAlignment.DataSource = formMLine.GetListOfAlignmentNames()

            If selAlignment IsNot Nothing Then
                ' Matching ignores case, and the loop does not stop at a hit, so if several names
                ' match, the last one stays selected.
                For Each item As String In comboBoxAssociateAlignment.Items
                    If String.Equals(item, selAlignment.Name, StringComparison.CurrentCultureIgnoreCase) Then
                        comboBoxAssociateAlignment.SelectedItem = item
                    End If
                Next
            Else
                ' With no alignment picked, the first entry, "None", is selected.
                If comboBoxAssociateAlignment.Items.Count > 0 Then
                    comboBoxAssociateAlignment.SelectedIndex = 0
                End If
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Could not load alignment names", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch
            MessageBox.Show("Could not load alignment names", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub buttonAdd_Click(sender As Object, e As EventArgs) Handles buttonAdd.Click
        Try
            Dim formNewSubLine As New formSubLine
            formNewSubLine.ShowDialog()

            ' The grid is rebuilt only when the subline dialog returns OK. Cancel leaves the grid
            ' as it was.
            If formNewSubLine.DialogResult = DialogResult.OK Then
                BindDataGrid()
            End If
        Catch
            System.Windows.MessageBox.Show("Error adding subline to multi-line pattern.")
        End Try
    End Sub

    Private Sub buttonRemove_Click(sender As Object, e As EventArgs) Handles buttonRemove.Click
        Try
            ' Uses the first selected row. With no row selected, SelectedRows(0) throws and the
            ' generic Catch shows a message, so the pattern is unchanged.
            Dim lineToRemove As classSubLine = DirectCast(DataGridView1.SelectedRows(0).DataBoundItem, classSubLine)
            MLine.SubLines.Remove(lineToRemove)
            ' Rebinding is needed because the grid is bound to a separate sorted list, not to
            ' MLine.SubLines itself.
            BindDataGrid()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            System.Windows.MessageBox.Show("Error removine subline from multi-line pattern.")
        Catch
            MessageBox.Show("Could not load alignment names", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub buttonNew_Click(sender As Object, e As EventArgs) Handles buttonNew.Click
        Try
            MLine = Nothing
            ' Replaces the shared pattern with an empty one. The title loses the old pattern name,
            ' and the grid is rebuilt empty.
            MLine = New classMLine("MLine")
            Me.Text = defaultFormText
            BindDataGrid()
        Catch
            System.Windows.MessageBox.Show("Error creating a new multi-line.")
        End Try
    End Sub

    Private Sub buttonSave_Click(sender As Object, e As EventArgs) Handles buttonSave.Click
        Try
            MLine.Save()
            ' The title gains the pattern name only when Save left a non-empty Name.
            If MLine.Name <> String.Empty Then
                Me.Text = defaultFormText & " - " & MLine.Name
            End If
        Catch
            System.Windows.MessageBox.Show("Error saving the multi-line pattern.")
        End Try
    End Sub

    Private Sub buttonOpen_Click(sender As Object, e As EventArgs) Handles buttonOpen.Click
        Try
            MLine.Open()
            ' The grid is rebound before the title changes, so the loaded sublines show even if
            ' the name is empty.
            BindDataGrid()
            If MLine.Name <> String.Empty Then
                Me.Text = defaultFormText & " - " & MLine.Name
            End If
        Catch ex As Exception
            System.Windows.MessageBox.Show("Error opening multi-line pattern.",
                "Error with Pattern",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub buttonDraw_Click(sender As Object, e As EventArgs) Handles buttonDraw.Click
        Try
            Me.Hide()
            ' Reads the combo box value before validation, so it is stored even when the draw is
            ' refused below.
            assAlignment = comboBoxAssociateAlignment.SelectedValue
            ' TextChanged clears a box's Tag when its typed station is not on the entity.
            If AppVars.CurveEntity IsNot Nothing AndAlso (Me.TextBoxBeginPoint.Tag Is Nothing OrElse Me.TextBoxEndPoint.Tag Is Nothing) Then
                System.Windows.MessageBox.Show("Error drawing multi-line: the begin or end station is not on the selected entity.",
                    "Error Drawing Pattern",
                    System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Error)
                Return
            End If
            ' The Tags hold the Point3d values set by entity selection, point picking or station
            ' typing.
            MLine.ActualStartingPoint = Me.TextBoxBeginPoint.Tag
            MLine.ActualEndingPoint = Me.TextBoxEndPoint.Tag
            Dim offset As Double = 0.0
            ' Only a positive offset is used. For example, "2.5" gives 2.5, while "-3", "0" or an
            ' empty box give 0.0. Text that cannot be parsed throws, and the generic Catch shows
            ' the error.
            If TextBoxOffset.Text <> String.Empty Then
                If Double.Parse(TextBoxOffset.Text) > 0.0 Then
                    offset = Double.Parse(TextBoxOffset.Text)
                End If
            End If
            ' Call draw
            MLine.Draw(offset)
            ' After erasing, the checkbox is unchecked and disabled until another entity is
            ' selected, so the same selection cannot be erased twice.
            If CheckBoxEraseEntity.Checked Then
                MLine.EraseSelectedEntities()
                labelSelectedEntity.Text = Nothing
                CheckBoxEraseEntity.Checked = False
                Me.CheckBoxEraseEntity.Enabled = False
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            System.Windows.MessageBox.Show("Error drawing multi-line: " & ex.Message,
                "Error Drawing Pattern",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Error)
        Catch
            System.Windows.MessageBox.Show("Error drawing multi-line: ",
                "Error Drawing Pattern",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Error)
        Finally
            Me.Show()
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch. Column widths are saved by index first and then restored, so
    ''' widths the user set survive a rebind. On the first call there are no columns to save.
    ''' </summary>
    Private Sub BindDataGrid()
        Try
            Dim columnSizes As New Dictionary(Of Integer, Double)
            For Each column As DataGridViewColumn In DataGridView1.Columns
                columnSizes.Add(column.Index, column.Width)
            Next

            ' The DataSource is nulled before Rows.Clear, because a bound grid does not allow its
            ' rows to be cleared directly.
            DataGridView1.DataSource = Nothing
            DataGridView1.Rows.Clear()
            DataGridView1.Columns.Clear()
            DataGridView1.Update()

            ' AutoGenerateColumns is False, so only the columns added below appear, each tied to a
            ' subline property through DataPropertyName.
            DataGridView1.AutoGenerateColumns = False
            DataGridView1.AutoSize = False
            ' Rows are sorted by Offset in ascending order. For example, offsets 5, -2 and 0 show
            ' as -2, 0, 5, whatever their order in SubLines.
            DataGridView1.DataSource = (From x In MLine.SubLines Order By x.Offset).ToList

            Dim dcName As New DataGridViewTextBoxColumn
            dcName.HeaderText = "Name"
            dcName.DataPropertyName = "Name"
            DataGridView1.Columns.Add(dcName)

            Dim dcPayItemId As New DataGridViewTextBoxColumn
            dcPayItemId.HeaderText = "PayItem Id"
            dcPayItemId.DataPropertyName = "PayItemId"
            DataGridView1.Columns.Add(dcPayItemId)

            Dim dcPayItemdescription As New DataGridViewTextBoxColumn
            dcPayItemdescription.HeaderText = "Description"
            dcPayItemdescription.DataPropertyName = "PayItemDescription"
            DataGridView1.Columns.Add(dcPayItemdescription)

            Dim dcLayer As New DataGridViewTextBoxColumn
            dcLayer.HeaderText = "Layer"
            dcLayer.DataPropertyName = "Layer"
            DataGridView1.Columns.Add(dcLayer)

            Dim dcOffset As New DataGridViewTextBoxColumn
            dcOffset.HeaderText = "Offset"
            dcOffset.DataPropertyName = "Offset"
            DataGridView1.Columns.Add(dcOffset)

            ' PayItem is bound but hidden, so each row still carries it without showing it.
            Dim dcPayItem As New DataGridViewTextBoxColumn
            dcPayItem.DataPropertyName = "PayItem"
            dcPayItem.Visible = False
            DataGridView1.Columns.Add(dcPayItem)

            ' Restores widths by column index, which lines up only because the six columns are
            ' always added in the same order.
            For Each column As DataGridViewColumn In DataGridView1.Columns
                If columnSizes.ContainsKey(column.Index) = True Then
                    column.Width = CInt(columnSizes(column.Index))
                End If
            Next

            ' Refreshing the CurrencyManager for the new list makes the grid redraw from the
            ' current data.
            Dim cm As CurrencyManager = CType(BindingContext.Item(DataGridView1.DataSource), CurrencyManager)
            cm.Refresh()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            System.Windows.MessageBox.Show("Error loading multi-line.")
        Catch
            System.Windows.MessageBox.Show("Error loading multi-line.")
        End Try

    End Sub

    ''' <summary>
    ''' Turns a cell click into a whole-row selection, so buttonRemove and the double-click handler
    ''' find a row in SelectedRows(0).
    ''' </summary>
    Private Sub DataGridView1_Click(sender As Object, e As EventArgs) Handles DataGridView1.Click
        Try
            If DataGridView1.Rows.Count > 0 Then
                Dim row As DataGridViewRow = DataGridView1.Rows(DataGridView1.SelectedCells.Item(0).RowIndex)
                row.Selected = True
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            System.Windows.MessageBox.Show("Error selecting subline.")
        Catch
            System.Windows.MessageBox.Show("Error selecting subline.")
        End Try
    End Sub

    ''' <summary>
    ''' Edits the bound subline object in place through formSubLine. The grid is rebuilt only on OK,
    ''' which also re-sorts it if the offset changed.
    ''' </summary>
    Private Sub DataGridView1_DoubleClick(sender As Object, e As EventArgs) Handles DataGridView1.DoubleClick
        Try
            If DataGridView1.Rows.Count > 0 Then
                Dim row As DataGridViewRow = DataGridView1.Rows(DataGridView1.SelectedCells.Item(0).RowIndex)
                row.Selected = True

                Dim lineToEdit As classSubLine = DirectCast(DataGridView1.SelectedRows(0).DataBoundItem, classSubLine)
                Dim formNewSubLine As New formSubLine(lineToEdit)
                If formNewSubLine.ShowDialog = DialogResult.OK Then
                    BindDataGrid()
                End If
            End If
        Catch
            System.Windows.MessageBox.Show("Error editing subline.")
        End Try
    End Sub

    ''' <summary>
    ''' Collects the names of every alignment in the active Civil document, after a leading "None"
    ''' entry. Each alignment is opened for read only to take its name. Any exception returns
    ''' Nothing instead of a partial list.
    ''' </summary>
    Public Shared Function GetListOfAlignmentNames() As List(Of String)
        Try
            '  Get a reference to the database
            Dim dm As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
            Dim db As Database = dm.MdiActiveDocument.Database
            Dim doc As CivilDocument = CivilApplication.ActiveDocument
            Dim alignmentNames As New List(Of String)
            alignmentNames.Add("None")
            Using transaction As Transaction = db.TransactionManager.StartTransaction
                Dim alignmentIds As ObjectIdCollection = doc.GetAlignmentIds
                For Each alignmentId As ObjectId In alignmentIds
                    Dim entity As Alignment = CType(transaction.GetObject(alignmentId, OpenMode.ForRead), Alignment)
                    Dim name As String = entity.Name
                    alignmentNames.Add(name)
                Next
            End Using
            Return alignmentNames
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case and stops at the first hit. If there is no match, or on any error, it
    ''' returns Nothing. A missing active document throws before the Try.
    ''' The alignment is returned open for read (ObjectId.Open), so it outlives the transaction: the caller closes or disposes it.
    ''' </summary>
    Public Shared Function GetAlignmentByName(name As String) As Alignment
        Dim db As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
        Dim resAlignment As Alignment = Nothing
        Try
            Using transaction As Transaction = db.TransactionManager.StartTransaction()
                Dim doc As CivilDocument = CivilApplication.ActiveDocument
                Dim alignmentIds As ObjectIdCollection = doc.GetAlignmentIds()
                For Each alignmentId As ObjectId In alignmentIds
                    Dim entity As Alignment = CType(transaction.GetObject(alignmentId, OpenMode.ForRead), Alignment)
                    ' Both sides are lower-cased, so "Main" matches "MAIN".
                    If name.ToLower = entity.Name.ToLower Then
                        resAlignment = CType(alignmentId.Open(OpenMode.ForRead), Alignment)
                        Exit For
                    End If
                Next
                transaction.Commit()
            End Using
            Return resAlignment
        Catch ex As System.Exception
            MessageBox.Show("Error get alignment name.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Erases every entity listed in ExternalCollection inside one locked transaction. The lock is
    ''' needed because the call comes from a modeless form or a document event, not from a command.
    ''' </summary>
    Private Sub CleanUpDoc()
        Try
            ' After SoftReset the collection is Nothing, and this block is skipped entirely,
            ' including the Clear.
            If AppVars.ExternalCollection IsNot Nothing Then
                If AppVars.ExternalCollection.Count > 0 Then
                    Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                    Dim db As Database = doc.Database
                    Using doclock As DocumentLock = doc.LockDocument
                        Using tx As Transaction = doc.TransactionManager.StartTransaction
                            For Each objId As ObjectId In AppVars.ExternalCollection
                                Dim objectToErase As DBObject = tx.GetObject(objId, OpenMode.ForRead)
                                ' Each id is cast to Curve. A non-curve throws, the Catch shows a
                                ' message, and the transaction is disposed without Commit, so
                                ' nothing in that batch is erased.
                                Dim entity As Autodesk.AutoCAD.DatabaseServices.Curve = CType(objectToErase, Autodesk.AutoCAD.DatabaseServices.Curve)
                                entity.UpgradeOpen()
                                entity.Erase()
                                entity.Dispose()
                            Next
                            tx.Commit()
                        End Using
                    End Using
                End If
                ' Clearing after a successful erase keeps the same ids from being erased twice on
                ' a later call.
                AppVars.ExternalCollection.Clear()
            End If

            ' Unhighlighting runs only if the erase step did not throw, because an exception skips
            ' straight to the Catch.
            UnHighlightElement()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Error trying to clean up document: " & ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As System.Exception
            MessageBox.Show("Error trying to clean up document: " & ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The entity is disposed and nulled, so later checks on AppVars.CurveEntity treat it as having
    ''' no selection.
    ''' </summary>
    Private Sub UnHighlightElement()
        If AppVars.CurveEntity IsNot Nothing Then
            AppVars.CurveEntity.Unhighlight()
            AppVars.CurveEntity.Dispose()
            AppVars.CurveEntity = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Drops the selection state without erasing anything, then reloads the alignment list for
    ''' whichever document is now active.
    ''' </summary>
    Private Sub SoftReset()
        selAlignment = Nothing
        assAlignment = Nothing
        AppVars.CurveEntity = Nothing
        AppVars.ExternalCollection = Nothing
        labelSelectedEntity.Text = ""
        FillAssociatedAlignmentDropDownList()
    End Sub

    ''' <summary>
    ''' Cleanup runs before the switch, while MdiActiveDocument is still the drawing that owns the
    ''' ids in ExternalCollection.
    ''' </summary>
    Private Sub MonitorDoc_DocumentToBeDeactivated(sender As Object, e As DocumentCollectionEventArgs)
        CleanUpDoc()
        SoftReset()
    End Sub

    Private Sub MonitorDoc_DocumentToBeDestroyed(sender As Object, e As DocumentCollectionEventArgs)
        CleanUpDoc()
        SoftReset()
    End Sub

    ''' <summary>
    ''' Activation only resets state. Any erasing has already happened when the previous document
    ''' was deactivated.
    ''' </summary>
    Private Sub MonitorDoc_DocumentActivated(sender As Object, e As DocumentCollectionEventArgs)
        SoftReset()
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentToBeDeactivated, AddressOf MonitorDoc_DocumentToBeDeactivated
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf MonitorDoc_DocumentToBeDestroyed
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentActivated, AddressOf MonitorDoc_DocumentActivated
    End Sub

    ''' <summary>
    ''' One handler serves both buttons. A button name containing "begin" fills the begin box, and
    ''' any other name fills the end box.
    ''' </summary>
    Private Sub ButtonSelectStationRange_Click(sender As Object, e As EventArgs) Handles ButtonSelectBeginPoint.Click, ButtonSelectEndPoint.Click
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim db As Database = doc.Database
        ' The point monitor is attached only while the prompt is active, and Finally always
        ' detaches it, even after an early Return.
        Dim pointfilter As New eventPointMonitor()
        Try
            Me.Hide()
            Dim btn As Button = TryCast(sender, Button)
            Using doclock As DocumentLock = doc.LockDocument
                Using transaction As Transaction = db.TransactionManager.StartTransaction
                    ' With no picked curve, nothing is prompted and the boxes stay as they were.
                    If AppVars.CurveEntity IsNot Nothing Then
                        AddHandler ed.PointMonitor, AddressOf pointfilter.SelectPointOnCurve_PointMonitor
                        Dim promptPointOptions As New PromptPointOptions("")
                        promptPointOptions.Message = vbCrLf & "Select a point: "
                        Dim pointResult As PromptPointResult = ed.GetPoint(promptPointOptions)
                        ' The picked point is snapped to the nearest point on the curve itself,
                        ' with no extension past its ends.
                        Dim pnt As Point3d = AppVars.CurveEntity.GetClosestPointTo(pointResult.Value, False)
                        ed.WriteMessage(vbCrLf)
                        If pointResult.Status <> PromptStatus.OK Then Return
                        If btn.Name.ToLower.Contains("begin") Then
                            If selAlignment IsNot Nothing Then
                                ' The station is the distance along the alignment plus
                                ' StartingStation. For example, with a start of 1000 and a point
                                ' 234.5 along, the station is 1234.5, shown as "12+34.5". Tag is
                                ' set after Text so the exact snapped point replaces the one
                                ' TextChanged computed from the rounded station.
                                TextBoxBeginPoint.Text = $"{(selAlignment.GetDistAtPoint(pnt) + selAlignment.StartingStation).ToString("00+##.##")}"
                                TextBoxBeginPoint.Tag = pnt
                            Else
                                ' Without an alignment, the full-precision point is echoed to the
                                ' command line, while the box shows two decimals.
                                ed.WriteMessage($"{vbCrLf}Selected Point: ({pnt.X}, {pnt.Y}, {pnt.Z}){vbCrLf}")
                                Dim x As String = pnt.X.ToString("0.##")
                                Dim y As String = pnt.Y.ToString("0.##")
                                Dim z As String = pnt.Z.ToString("0.##")
                                Dim textPnt = $"({x}, {y}, {z})"
                                TextBoxBeginPoint.Text = textPnt
                                TextBoxBeginPoint.Tag = pnt
                            End If
                        Else
                            If selAlignment IsNot Nothing Then
                                TextBoxEndPoint.Text = $"{(selAlignment.GetDistAtPoint(pnt) + selAlignment.StartingStation).ToString("00+##.##")}"
                                TextBoxEndPoint.Tag = pnt
                            Else
                                ed.WriteMessage($"{vbCrLf}Selected Point: ({pnt.X}, {pnt.Y}, {pnt.Z}){vbCrLf}")
                                Dim x As String = pnt.X.ToString("0.##")
                                Dim y As String = pnt.Y.ToString("0.##")
                                Dim z As String = pnt.Z.ToString("0.##")
                                Dim textPnt = $"({x}, {y}, {z})"
                                TextBoxEndPoint.Text = textPnt
                                TextBoxEndPoint.Tag = pnt
                            End If
                        End If
                    End If
                    ' Queues a graphics flush and commits, so the screen is updated before the
                    ' form reappears.
                    transaction.TransactionManager.QueueForGraphicsFlush()
                    transaction.Commit()
                End Using
            End Using
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MessageBox.Show("Could not select begin point: " & exp.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch exp As Autodesk.Civil.CivilException
            MessageBox.Show("Could not select begin point: " & exp.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            RemoveHandler ed.PointMonitor, AddressOf pointfilter.SelectPointOnCurve_PointMonitor
            Me.Show()
        End Try
    End Sub

    ''' <summary>
    ''' Station text is turned back into a point here. For example, with StartingStation 1000,
    ''' "12+34.5" becomes 1234.5, which is 234.5 along the alignment. Text without "+", such as
    ''' coordinates or an empty box, leaves Tag unchanged. Any failure, including a null
    ''' selAlignment, unparsable text or a station off the alignment, clears Tag, so Draw refuses
    ''' the box rather than use its previous point.
    ''' </summary>
    Private Sub TextBoxBeginPoint_TextChanged(sender As Object, e As EventArgs) Handles TextBoxEndPoint.TextChanged, TextBoxBeginPoint.TextChanged
        Try
            Dim thisTextBox As TextBox = TryCast(sender, TextBox)

            ' The box to update is chosen by name, matching the "begin" test used by the
            ' point-picking handler.
            If thisTextBox.Name.ToLower.Contains("begin") Then
                If TextBoxBeginPoint.Text.Contains("+") Then
                    ' CDbl parses with the current culture after the "+" is removed, so "12+34.5"
                    ' is read as 1234.5.
                    Dim sta As Double = CDbl(TextBoxBeginPoint.Text.Replace("+", ""))
                    Dim dist As Double = sta - selAlignment.StartingStation
                    Dim distPnt As Point3d = selAlignment.GetPointAtDist(dist)
                    TextBoxBeginPoint.Tag = distPnt
                End If
            Else
                If TextBoxEndPoint.Text.Contains("+") Then
                    Dim sta As Double = CDbl(TextBoxEndPoint.Text.Replace("+", ""))
                    Dim dist As Double = sta - selAlignment.StartingStation
                    Dim distPnt As Point3d = selAlignment.GetPointAtDist(dist)
                    TextBoxEndPoint.Tag = distPnt
                End If
            End If
        Catch
            CType(sender, TextBox).Tag = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' On leaving the box, its text is replaced with the converter's decimal-feet result, so Draw
    ''' later parses a plain number. A failed conversion leaves the text as typed.
    ''' </summary>
    Private Sub TextBoxOffset_Leave(sender As Object, e As EventArgs) Handles TextBoxOffset.Leave
        Try
            TextBoxOffset.Text = classUtiles.ConvertFeetAndInchesToDecimalFeet(TextBoxOffset.Text)
        Catch
            MessageBox.Show("Could not convert feet and inches to decimal feet.", "Error")
        End Try
    End Sub
End Class
