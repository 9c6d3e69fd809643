Namespace AECPayItems
    Public Class PayItemID
        Public Property ID As String
    End Class
End Namespace
