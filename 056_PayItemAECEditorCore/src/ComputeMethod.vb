''' <summary>
''' A compute method as listed in the dialog's drop-down, with the adhocs a pay item using it
''' starts with.
''' </summary>
Public Class ComputeMethod
    Public Property Name As String
    Public Property Adhocs As List(Of GEOPayItems.PayItem.AdhocClass)

    ''' <summary>
    ''' The drop-down shows, and matches a pay item's compute method by, this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
