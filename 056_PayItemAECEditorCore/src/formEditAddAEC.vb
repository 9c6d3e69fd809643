''' <summary>
''' Dialog that edits the pay item tagged on the list view's selected item, or builds a new one and
''' appends it to the list held in the list view's Tag.
''' </summary>
Public Class formEditAddAEC
    Private col As List(Of AECPayItems.PayItem)
    Private ListViewPayitems As ListView
    Private lvi As ListViewItem = Nothing
    Private pi As AECPayItems.PayItem = Nothing
    Private Initializing As Boolean = True ' Prevent multiple reaction events.
    Private CopyRows As New List(Of DataGridViewRow)
    Private SelectTextAll As Boolean = True

    Public Sub New(ByRef lv As ListView)
        ListViewPayitems = lv

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub formEditAddAEC_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Center the StartPosition....
        Dim targetCenter As Point
        ' Needs an Owner, so the dialog must be shown with one. Example: an owner at (100,50)
        ' sized 800x600 has its center at (500,350), so a 500x300 dialog is placed at (250,200).
        targetCenter = New Point(Me.Owner.Location.X + Me.Owner.Width / 2, Me.Owner.Location.Y + Me.Owner.Height / 2)
        Me.Location = New Point(targetCenter.X - Me.Width / 2, targetCenter.Y - Me.Height / 2)


        ' Only the first selected item is edited. With nothing selected, pi stays Nothing and the
        ' form runs in add mode.
        If ListViewPayitems.SelectedItems.Count > 0 Then
            lvi = ListViewPayitems.SelectedItems(0)
        End If
        ' col is Nothing when the Tag holds no list of this type.
        col = TryCast(ListViewPayitems.Tag, List(Of AECPayItems.PayItem))
        If lvi IsNot Nothing Then
            pi = TryCast(lvi.Tag, AECPayItems.PayItem)
        End If

        DataGridViewAdhocs.AutoGenerateColumns = False          ' This is required to prevent duplicate columns.
        DataGridViewAdhocs.AutoResizeColumns()
        TextBoxPayItemID.AutoCompleteCustomSource = PayitemsAutoCompleteAEC
        ComboBoxComputeMethod.DataSource = ComputeMethodsAEC
        TextBoxDescription.AutoCompleteCustomSource = DescriptionsAutoCompleteAEC
        TextBoxComputeDescription.AutoCompleteCustomSource = ComputeDescriptionsAutoCompleteAEC
        ComboBoxGroupId.DataSource = GroupIds
        ComboBoxSpecYear.DataSource = SpecYears

        If pi Is Nothing Then
            ' ButtonApply compares against these exact placeholder strings, so they must change
            ' together.
            TextBoxPayItemID.Text = "- Enter Pay Item ID -"
            TextBoxDescription.Text = "- Enter Description -"
            TextBoxComputeDescription.Text = "- Enter Description -"
            ' With no existing item there is nothing to edit in place, so adding is forced on.
            CheckBoxAddPayItem.Enabled = False
            CheckBoxAddPayItem.Checked = True
        Else
            If pi.AdhocGroup IsNot Nothing Then
                If pi.AdhocGroup.Adhocs IsNot Nothing Then
                    For Each adhoc As GEOPayItems.PayItem.AdhocClass In pi.AdhocGroup.Adhocs
                        Try
                            Dim row() As String = {adhoc.Name, adhoc.Value}
                            DataGridViewAdhocs.Rows.Add(row)
                        Catch ex As Exception
                            ' This is needed because of the adding flag of <>. Popup does not like these.
                        End Try
                    Next
                End If
            End If
            TextBoxPayItemID.Text = pi.PayItemID.ID
            TextBoxDescription.Text = pi.PayItemDescription
            ' Setting this can raise SelectedIndexChanged. Initializing is still True here, so the
            ' adhoc rows just loaded are kept.
            ComboBoxComputeMethod.Text = pi.ComputeMethod
            TextBoxComputeDescription.Text = pi.ComputeMethodDescription
            ComboBoxGroupId.Text = pi.GroupId
            ComboBoxSpecYear.Text = pi.SpecBookVersion
        End If
        ' Cleared only after every field is set, so the load itself never replaces the grid.
        Initializing = False
    End Sub

    ''' <summary>
    ''' Any rows the user edited are discarded. A method whose Adhocs is Nothing leaves the grid as
    ''' it is.
    ''' </summary>
    Private Sub ComboBoxComputeMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxComputeMethod.SelectedIndexChanged
        ' When the compute method changes, change the adhocs to be from the new compute method.
        If Initializing Then
            Return
        End If

        ' Nothing when the selection is not a ComputeMethod.
        Dim cm = TryCast(ComboBoxComputeMethod.SelectedItem, ComputeMethod)
        If cm Is Nothing Then
            Return
        End If

        Dim adhocs = cm.Adhocs

        If adhocs Is Nothing Then
            Return
        Else
            DataGridViewAdhocs.Rows.Clear()
            For Each adhoc As GEOPayItems.PayItem.AdhocClass In adhocs
                Try
                    Dim row() As String = {adhoc.Name, adhoc.Value}
                    DataGridViewAdhocs.Rows.Add(row)
                Catch ex As Exception
                    ' This is needed because of the adding flag of <>. Popup does not like these.
                End Try
            Next
        End If
    End Sub

    Private Sub ContextMenuStripFavoritesEdit_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStripAdhocsEdit.Opening
        ' This routine handles when the context menu pops up. It disables because we don't have the class configured yet....
        ' right click is not supported....
        If DataGridViewAdhocs.SelectedRows.Count = 0 Then
            e.Cancel = True

            ' Now enable or disable the Paste Menu Item Depending on if it can be done .....
        End If
        If CopyRows.Count = 0 Then
            PasteToolStripMenuItem.Enabled = False
        Else
            PasteToolStripMenuItem.Enabled = True
        End If
    End Sub

    Private Sub InsertToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InsertToolStripMenuItem.Click
        Try
            With DataGridViewAdhocs
                Dim SelectedRows As Selected = New Selected(.SelectedRows.SyncRoot)
                Dim iCurrentIndex As Integer = SelectedRows.First.Index             ' Find where the user clicked.
                Dim iNumberOfRows As Integer = .SelectedRows.Count                  ' determine how many rows they selected.
                ' Puts iNumberOfRows copies of the row at iCurrentIndex at that index, above it.
                ' Any failure is silently ignored.
                .Rows.InsertCopies(iCurrentIndex, iCurrentIndex, iNumberOfRows)     ' Insert the rows above the current position.
            End With
        Catch ex As Exception
            ' Not sure what to do here
        End Try
    End Sub

    ''' <summary>
    ''' Failures are swallowed, so the grid may keep some of the selected rows.
    ''' </summary>
    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        Try
            For Each row As DataGridViewRow In DataGridViewAdhocs.SelectedRows
                DataGridViewAdhocs.Rows.Remove(row)
            Next
        Catch ex As Exception
            ' Not sure what to do here
        End Try
    End Sub


    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        Try
            With DataGridViewAdhocs
                ' Rows from an earlier Copy are dropped. The selection is cleared afterwards so a
                ' single paste target can be picked.
                CopyRows.Clear()                            ' Start out empty
                Dim oRows As New Selected(.SelectedRows)    ' This get you the selected rows.....as objects.
                For Each row In oRows.Items
                    Dim cr = row.value
                    CopyRows.Add(cr)    ' These are now a set of contiguous rows to
                Next
                For Each row As DataGridViewRow In .SelectedRows
                    row.Selected = False
                Next
            End With
        Catch ex As Exception
            ' Not sure what to do here
        End Try
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        Try

            With DataGridViewAdhocs
                Dim iPosition As Integer
                Dim sMessage As String

                ' check for multiselection.
                If .SelectedRows.Count > 1 Then
                    sMessage = "This command cannot be performed with multiple selections." & vbLf & vbLf & _
                        "Select a single row and click the command again."
                    MsgBox(sMessage, MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    Return
                End If
                ' Get the place to copy them from
                For Each aRow As DataGridViewRow In CopyRows
                    ' A cell whose Value is Nothing throws here and ends the paste.
                    Dim PastedRows() As String = {aRow.Cells(0).Value.ToString, aRow.Cells(1).Value.ToString}
                    ' Each insert lands at the target row's index and pushes the target down.
                    .Rows.Insert(.SelectedRows().Item(0).Index, PastedRows)
                Next
                ' Example: a target at 2 with 3 copied rows is now at 5.
                iPosition = .SelectedRows().Item(0).Index

                ' Now I have to delete the rows that were selected to copy, wherever the paste moved them.
                For Each aRow As DataGridViewRow In CopyRows
                    Try
                        DataGridViewAdhocs.Rows.Remove(aRow)
                    Catch
                    End Try
                Next
                .SelectedRows(0).Selected = False       ' Deselect the one they selected.

                ' Last we need to reselect the pasted rows....
                iPosition = .CurrentRow.Index - CopyRows.Count                    ' Find the first row they pasted.
                For Each aRow As DataGridViewRow In CopyRows
                    .Rows(iPosition).Selected = True
                    iPosition += 1
                Next
            End With
        Catch ex As Exception
            ' Not sure what to do here
        End Try
    End Sub


    ' This section handles the adhocs datagridview.
    Private Enum cols
        Name
        Value
    End Enum

    ''' <summary>
    ''' Handling this event keeps the grid's default error dialog from appearing.
    ''' </summary>
    Private Sub DataGridViewAdhocs_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridViewAdhocs.DataError
        e.Cancel = False
    End Sub

    Private Sub TextBox_Enter(sender As Object, e As EventArgs) Handles TextBoxPayItemID.Enter, TextBoxDescription.Enter, TextBoxComputeDescription.Enter
        CType(sender, TextBox).SelectAll()
        SelectTextAll = True
    End Sub

    Private Sub TextBox_GotFocus(sender As Object, e As EventArgs) Handles TextBoxPayItemID.GotFocus, TextBoxDescription.GotFocus, TextBoxComputeDescription.GotFocus
        SelectTextAll = True
    End Sub

    ''' <summary>
    ''' Enter selects all, but the click that caused it would reset the caret. So the first click
    ''' selects all again, and later clicks place the caret normally.
    ''' </summary>
    Private Sub TextBox_MouseClick(ByVal sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TextBoxPayItemID.MouseClick, TextBoxDescription.MouseClick, TextBoxComputeDescription.MouseClick
        Try
            If SelectTextAll Then
                CType(sender, TextBox).SelectAll()
                SelectTextAll = False
            End If
        Catch
        End Try
    End Sub


    Private Sub ButtonApply_Click(sender As Object, e As EventArgs) Handles ButtonApply.Click
        ' Look at all the required fields and see if they are properly filled.
        TabControl1.SelectedTab = TabPageRequired
        If TextBoxPayItemID.Text = "- Enter Pay Item ID -" Then
            LabelStatus.Text = "Must enter valid pay item."
            TextBoxPayItemID.Select()
            TextBoxPayItemID.SelectAll()
            Return
        End If
        ' Index 0 counts as "not chosen". Empty text in a text box passes.
        If ComboBoxComputeMethod.SelectedIndex = 0 Then
            LabelStatus.Text = "Must enter Compute Method."
            ComboBoxComputeMethod.Select()
            ComboBoxComputeMethod.SelectAll()
            Return
        End If
        If TextBoxDescription.Text = "- Enter Description -" Then
            LabelStatus.Text = "Must enter description."
            TextBoxDescription.Select()
            TextBoxDescription.SelectAll()
            Return
        End If

        If TextBoxComputeDescription.Text = "- Enter Description -" Then
            LabelStatus.Text = "Must enter description."
            TextBoxComputeDescription.Select()
            TextBoxComputeDescription.SelectAll()
            Return
        End If

        If ComboBoxGroupId.SelectedIndex = 0 Then
            LabelStatus.Text = "Must enter Group Id."
            ComboBoxGroupId.Select()
            ComboBoxGroupId.SelectAll()
            Return
        End If

        If ComboBoxSpecYear.SelectedIndex = 0 Then
            LabelStatus.Text = "Must enter Spec Year."
            ComboBoxSpecYear.Select()
            ComboBoxSpecYear.SelectAll()
            Return
        End If

        If pi Is Nothing Then
            pi = New AECPayItems.PayItem
        End If
        If CheckBoxAddPayItem.Checked Then
            ' Adding works on a copy, so an item picked as a template is left unchanged.
            pi = pi.Clone
        End If

        With pi
            .PayItemID.ID = TextBoxPayItemID.Text
            .PayItemDescription = TextBoxDescription.Text
            .ComputeMethod = ComboBoxComputeMethod.Text
            .ComputeMethodDescription = TextBoxComputeDescription.Text
            .SpecBookVersion = ComboBoxSpecYear.Text
            .GroupId = ComboBoxGroupId.Text
            If .AdhocGroup Is Nothing Then
                .AdhocGroup = New AECPayItems.AdhocGroup
            End If
            ' The grid fully replaces the item's adhocs.
            .AdhocGroup.Adhocs = getAdhocsFromGridAEC(DataGridViewAdhocs)
        End With
        If CheckBoxAddPayItem.Checked Then
            If col Is Nothing Then
                col = New List(Of AECPayItems.PayItem)
                ListViewPayitems.Tag = col
            End If
            col.Add(pi)
        End If
        ' The dialog closes only here, after every check has passed.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
    End Sub
End Class
