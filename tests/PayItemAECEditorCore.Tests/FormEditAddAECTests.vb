''' <summary>
''' The edit/add dialog driven in-process as a user would: shown over an owner window, fields set,
''' buttons and menu items clicked.
''' </summary>
Public Class FormEditAddAECTests
    Implements IDisposable

    Private ReadOnly Owner As New Form
    Private ReadOnly ListViewPayItems As New ListView

    Shared Sub New()
        If ComputeMethodsAEC.Count = 1 Then
            ComputeMethodsAEC.Add(New ComputeMethod With {.Name = "Count", .Adhocs = Adhocs("Count", "1")})
            ComputeMethodsAEC.Add(New ComputeMethod With {.Name = "Length", .Adhocs = Adhocs("Width", "6", "Color", "White")})
            GroupIds.AddRange({"1", "2"})
            SpecYears.AddRange({"2024", "2025"})
        End If
    End Sub

    Public Sub New()
        Owner.Controls.Add(ListViewPayItems)
        Owner.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Owner.Dispose()
    End Sub

    Private Shared Function Adhocs(ParamArray nameValues() As String) As List(Of GEOPayItems.PayItem.AdhocClass)
        Dim list As New List(Of GEOPayItems.PayItem.AdhocClass)
        For i = 0 To nameValues.Length - 1 Step 2
            list.Add(New GEOPayItems.PayItem.AdhocClass With {.Name = nameValues(i), .Value = nameValues(i + 1)})
        Next
        Return list
    End Function

    Private Function Mobilization() As AECPayItems.PayItem
        Return New AECPayItems.PayItem With {.PayItemID = New AECPayItems.PayItemID With {.ID = "0101 1"}, .PayItemDescription = "Mobilization",
            .ComputeMethod = "Count", .ComputeMethodDescription = "Each", .GroupId = "1", .SpecBookVersion = "2025",
            .AdhocGroup = New AECPayItems.AdhocGroup With {.Adhocs = Adhocs("Count", "1", "Phase", "2")}}
    End Function

    ''' <summary>Lists the pay items, selects the one at selectIndex (or none) and shows the dialog.</summary>
    Private Function OpenDialog(payItems As List(Of AECPayItems.PayItem), selectIndex As Integer) As formEditAddAEC
        ListViewPayItems.Tag = payItems
        If payItems IsNot Nothing Then
            For Each pi In payItems
                ListViewPayItems.Items.Add(New ListViewItem(pi.PayItemID.ID) With {.Tag = pi})
            Next
        End If
        If selectIndex >= 0 Then ListViewPayItems.Items(selectIndex).Selected = True
        Dim dialog As New formEditAddAEC(ListViewPayItems)
        dialog.Show(Owner)
        Return dialog
    End Function

    <Fact>
    Public Sub EditChangesTheSelectedPayItemInPlace()
        Dim payItems As New List(Of AECPayItems.PayItem) From {Mobilization()}
        Using dialog = OpenDialog(payItems, 0)
            Assert.Equal("0101 1", dialog.TextBoxPayItemID.Text)
            Assert.Equal("Count", dialog.ComboBoxComputeMethod.Text)
            Assert.Equal(2, dialog.DataGridViewAdhocs.Rows.Count - 1)

            dialog.TextBoxDescription.Text = "Mobilization, phase 2"
            dialog.ComboBoxSpecYear.SelectedItem = "2024"
            dialog.DataGridViewAdhocs.Rows(1).Cells(1).Value = "3"
            dialog.ButtonApply.PerformClick()

            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Dim edited = Assert.Single(payItems)
            Assert.Equal("Mobilization, phase 2", edited.PayItemDescription)
            Assert.Equal("2024", edited.SpecBookVersion)
            Assert.Equal({"Count=1", "Phase=3"}, edited.AdhocGroup.Adhocs.Select(Function(a) a.Name & "=" & a.Value))
        End Using
    End Sub

    <Fact>
    Public Sub AddWithNothingSelectedStoresTheNewItemInTheListViewsList()
        Using dialog = OpenDialog(Nothing, -1)
            Assert.True(dialog.CheckBoxAddPayItem.Checked)
            Assert.False(dialog.CheckBoxAddPayItem.Enabled)

            dialog.TextBoxPayItemID.Text = "0711 11 125"
            dialog.TextBoxDescription.Text = "Thermoplastic, White, Solid, 6 in"
            dialog.ComboBoxComputeMethod.SelectedIndex = 2     ' Length: its adhocs fill the grid
            dialog.TextBoxComputeDescription.Text = "Length of line"
            dialog.ComboBoxGroupId.SelectedIndex = 2
            dialog.ComboBoxSpecYear.SelectedIndex = 2
            dialog.ButtonApply.PerformClick()

            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Dim added = Assert.Single(Assert.IsType(Of List(Of AECPayItems.PayItem))(ListViewPayItems.Tag))
            Assert.Equal("0711 11 125", added.PayItemID.ID)
            Assert.Equal("Length", added.ComputeMethod)
            Assert.Equal("2", added.GroupId)
            Assert.Equal({"Width=6", "Color=White"}, added.AdhocGroup.Adhocs.Select(Function(a) a.Name & "=" & a.Value))
        End Using
    End Sub

    <Fact>
    Public Sub AddFromASelectedItemLeavesTheTemplateUnchanged()
        Dim template = Mobilization()
        Dim payItems As New List(Of AECPayItems.PayItem) From {template}
        Using dialog = OpenDialog(payItems, 0)
            dialog.CheckBoxAddPayItem.Checked = True
            dialog.TextBoxPayItemID.Text = "0101 2"
            dialog.DataGridViewAdhocs.Rows(0).Cells(1).Value = "5"
            dialog.ButtonApply.PerformClick()

            Assert.Equal(2, payItems.Count)
            Assert.Equal("0101 1", template.PayItemID.ID)
            Assert.Equal("1", template.AdhocGroup.Adhocs(0).Value)
            Assert.Equal("0101 2", payItems(1).PayItemID.ID)
            Assert.Equal("5", payItems(1).AdhocGroup.Adhocs(0).Value)
        End Using
    End Sub

    <Fact>
    Public Sub OkWithARequiredFieldLeftOpenSaysWhichAndKeepsTheDialog()
        Dim payItems As New List(Of AECPayItems.PayItem)
        Using dialog = OpenDialog(payItems, -1)
            dialog.ButtonApply.PerformClick()
            Assert.Equal("Must enter valid pay item.", dialog.LabelStatus.Text)

            dialog.TextBoxPayItemID.Text = "0101 1"
            dialog.ButtonApply.PerformClick()
            Assert.Equal("Must enter Compute Method.", dialog.LabelStatus.Text)

            dialog.ComboBoxComputeMethod.SelectedIndex = 1
            dialog.TextBoxDescription.Text = "Mobilization"
            dialog.TextBoxComputeDescription.Text = "Each"
            dialog.ComboBoxGroupId.SelectedIndex = 1
            dialog.ButtonApply.PerformClick()
            Assert.Equal("Must enter Spec Year.", dialog.LabelStatus.Text)

            Assert.Equal(DialogResult.None, dialog.DialogResult)
            Assert.Empty(payItems)
        End Using
    End Sub

    <Fact>
    Public Sub CopyThenPasteMovesTheCopiedRowsAboveTheTargetRow()
        Dim pi = Mobilization()
        pi.AdhocGroup.Adhocs = Adhocs("A", "1", "B", "2", "C", "3", "D", "4", "E", "5")
        Using dialog = OpenDialog(New List(Of AECPayItems.PayItem) From {pi}, 0)
            Dim grid = dialog.DataGridViewAdhocs
            dialog.TabControl1.SelectedIndex = 1
            grid.ClearSelection()
            grid.Rows(3).Selected = True
            grid.Rows(4).Selected = True
            dialog.CopyToolStripMenuItem.PerformClick()
            grid.CurrentCell = grid.Rows(1).Cells(0)
            dialog.PasteToolStripMenuItem.PerformClick()

            Assert.Equal({"A", "D", "E", "B", "C"}, getAdhocsFromGridAEC(grid).Select(Function(a) a.Name))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedRows()
        Dim pi = Mobilization()
        pi.AdhocGroup.Adhocs = Adhocs("A", "1", "B", "2", "C", "3", "D", "4")
        Using dialog = OpenDialog(New List(Of AECPayItems.PayItem) From {pi}, 0)
            Dim grid = dialog.DataGridViewAdhocs
            dialog.TabControl1.SelectedIndex = 1
            grid.ClearSelection()
            grid.Rows(1).Selected = True
            grid.Rows(3).Selected = True
            dialog.DeleteToolStripMenuItem.PerformClick()
            Assert.Equal({"A", "C"}, getAdhocsFromGridAEC(grid).Select(Function(a) a.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAnotherComputeMethodReplacesTheAdhocs()
        Using dialog = OpenDialog(New List(Of AECPayItems.PayItem) From {Mobilization()}, 0)
            dialog.ComboBoxComputeMethod.SelectedIndex = 2
            Assert.Equal({"Width", "Color"}, getAdhocsFromGridAEC(dialog.DataGridViewAdhocs).Select(Function(a) a.Name))
            dialog.ComboBoxComputeMethod.SelectedIndex = 0     ' the placeholder has no adhocs: grid kept
            Assert.Equal({"Width", "Color"}, getAdhocsFromGridAEC(dialog.DataGridViewAdhocs).Select(Function(a) a.Name))
        End Using
    End Sub
End Class
