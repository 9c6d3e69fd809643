''' <summary>
''' Example: a window listing a few AEC pay items. "Edit / Add..." opens the edit dialog on the
''' selected item (or, with none selected, on a new one), and the list shows the result after OK.
''' </summary>
Module Example
    Private ListViewPayItems As ListView

    <STAThread>
    Sub Main()
        ComputeMethodsAEC.Add(New ComputeMethod With {.Name = "Count", .Adhocs = Adhocs("Count", "1")})
        ComputeMethodsAEC.Add(New ComputeMethod With {.Name = "Length", .Adhocs = Adhocs("Width", "6", "Color", "White")})
        ComputeMethodsAEC.Add(New ComputeMethod With {.Name = "Lump Sum"})
        GroupIds.AddRange({"1", "2", "3"})
        SpecYears.AddRange({"2024", "2025"})

        Dim payItems As New List(Of AECPayItems.PayItem) From {
            New AECPayItems.PayItem With {.PayItemID = New AECPayItems.PayItemID With {.ID = "0101 1"}, .PayItemDescription = "Mobilization",
                .ComputeMethod = "Lump Sum", .ComputeMethodDescription = "One per project", .GroupId = "1", .SpecBookVersion = "2025"},
            New AECPayItems.PayItem With {.PayItemID = New AECPayItems.PayItemID With {.ID = "0711 11 125"}, .PayItemDescription = "Thermoplastic, White, Solid, 6 in",
                .ComputeMethod = "Length", .ComputeMethodDescription = "Length of line", .GroupId = "2", .SpecBookVersion = "2025",
                .AdhocGroup = New AECPayItems.AdhocGroup With {.Adhocs = Adhocs("Width", "6", "Color", "White")}}}
        For Each pi In payItems
            PayitemsAutoCompleteAEC.Add(pi.PayItemID.ID)
            DescriptionsAutoCompleteAEC.Add(pi.PayItemDescription)
            ComputeDescriptionsAutoCompleteAEC.Add(pi.ComputeMethodDescription)
        Next

        Dim form As New Form With {.Text = "AEC pay items", .ClientSize = New Size(700, 300)}
        ListViewPayItems = New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False, .Tag = payItems}
        For Each header In {"Pay Item ID", "Description", "Compute Method", "Group Id", "Spec Year", "Adhocs"}
            ListViewPayItems.Columns.Add(header, If(header = "Description", 200, 90))
        Next
        Dim buttonEdit As New Button With {.Text = "Edit / Add...", .Dock = DockStyle.Bottom}
        AddHandler buttonEdit.Click, Sub()
                                         Using dialog As New formEditAddAEC(ListViewPayItems)
                                             If dialog.ShowDialog(form) = DialogResult.OK Then ShowPayItems()
                                         End Using
                                     End Sub
        form.Controls.Add(ListViewPayItems)
        form.Controls.Add(buttonEdit)
        ShowPayItems()
        Application.Run(form)
    End Sub

    Private Function Adhocs(ParamArray nameValues() As String) As List(Of GEOPayItems.PayItem.AdhocClass)
        Dim list As New List(Of GEOPayItems.PayItem.AdhocClass)
        For i = 0 To nameValues.Length - 1 Step 2
            list.Add(New GEOPayItems.PayItem.AdhocClass With {.Name = nameValues(i), .Value = nameValues(i + 1)})
        Next
        Return list
    End Function

    Private Sub ShowPayItems()
        ListViewPayItems.Items.Clear()
        For Each pi As AECPayItems.PayItem In ListViewPayItems.Tag
            Dim adhocText = If(pi.AdhocGroup?.Adhocs Is Nothing, "", String.Join(", ", pi.AdhocGroup.Adhocs.Select(Function(a) a.Name & "=" & a.Value)))
            ListViewPayItems.Items.Add(New ListViewItem({pi.PayItemID.ID, pi.PayItemDescription, pi.ComputeMethod, pi.GroupId, pi.SpecBookVersion, adhocText}) With {.Tag = pi})
        Next
    End Sub
End Module
