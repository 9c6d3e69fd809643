''' <summary>
''' The selected rows of a grid in row order: a grid lists its selected rows latest-selected first.
''' </summary>
Public Class Selected
    Public Class Item
        Public Property Index As Integer
        Public Property Value As DataGridViewRow
    End Class

    Public ReadOnly Property Items As New List(Of Item)

    Public Sub New(rows As IEnumerable)
        For Each row As DataGridViewRow In rows
            Items.Add(New Item With {.Index = row.Index, .Value = row})
        Next
        Items.Sort(Function(a, b) a.Index.CompareTo(b.Index))
    End Sub

    ''' <summary>
    ''' The topmost selected row.
    ''' </summary>
    Public ReadOnly Property First As Item
        Get
            Return Items(0)
        End Get
    End Property
End Class
