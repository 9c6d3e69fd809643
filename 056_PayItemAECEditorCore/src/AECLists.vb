''' <summary>
''' The lists the edit dialog's boxes offer. The program that holds the pay items fills them;
''' index 0 of each drop-down list is the "not chosen" entry the dialog checks for.
''' </summary>
Public Module AECLists
    Public PayitemsAutoCompleteAEC As New AutoCompleteStringCollection
    Public DescriptionsAutoCompleteAEC As New AutoCompleteStringCollection
    Public ComputeDescriptionsAutoCompleteAEC As New AutoCompleteStringCollection
    Public ComputeMethodsAEC As New List(Of ComputeMethod) From {New ComputeMethod With {.Name = "- Select Compute Method -"}}
    Public GroupIds As New List(Of String) From {"- Select Group Id -"}
    Public SpecYears As New List(Of String) From {"- Select Spec Year -"}

    ''' <summary>
    ''' The adhocs in the grid, one per row, leaving out the empty row for new entries.
    ''' </summary>
    Public Function getAdhocsFromGridAEC(grid As DataGridView) As List(Of GEOPayItems.PayItem.AdhocClass)
        Dim adhocs As New List(Of GEOPayItems.PayItem.AdhocClass)
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow Then
                adhocs.Add(New GEOPayItems.PayItem.AdhocClass With {.Name = CStr(row.Cells(0).Value), .Value = CStr(row.Cells(1).Value)})
            End If
        Next
        Return adhocs
    End Function
End Module
