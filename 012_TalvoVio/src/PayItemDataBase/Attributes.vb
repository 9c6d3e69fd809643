Namespace Global.PayItemDataBase
    ''' <summary>
    ''' What the pay item database holds for one pay item.
    ''' </summary>
    Public Class Attributes
        Public Property Id As String
        Public Property Description As String
        Public Property Layer As String
        Public Property Adhocs As New List(Of Adhoc)
    End Class
End Namespace
