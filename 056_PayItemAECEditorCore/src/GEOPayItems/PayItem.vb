Namespace GEOPayItems
    Public Class PayItem
        ''' <summary>
        ''' One adhoc name/value pair, shared by AEC pay items and compute methods.
        ''' </summary>
        Public Class AdhocClass
            Public Property Name As String
            Public Property Value As String
        End Class
    End Class
End Namespace
