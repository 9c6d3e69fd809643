Namespace Global.PayItemDataBase
    ''' <summary>
    ''' A named extra value of a pay item, such as its stripe or skip length.
    ''' </summary>
    Public Class Adhoc
        Public Property Name As String
        Public Property Value As String
    End Class
End Namespace
