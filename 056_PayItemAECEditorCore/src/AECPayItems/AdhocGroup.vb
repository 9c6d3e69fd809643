Namespace AECPayItems
    ''' <summary>
    ''' The adhoc name/value pairs of one pay item.
    ''' </summary>
    Public Class AdhocGroup
        Public Property Adhocs As List(Of GEOPayItems.PayItem.AdhocClass)
    End Class
End Namespace
