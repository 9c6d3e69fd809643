Namespace AECPayItems
    ''' <summary>
    ''' An AEC pay item as the edit dialog shows it: id, descriptions, compute method, group, spec
    ''' year and its adhocs.
    ''' </summary>
    Public Class PayItem
        Public Property PayItemID As New PayItemID
        Public Property PayItemDescription As String
        Public Property ComputeMethod As String
        Public Property ComputeMethodDescription As String
        Public Property GroupId As String
        Public Property SpecBookVersion As String
        Public Property AdhocGroup As AdhocGroup

        ''' <summary>
        ''' A copy that shares nothing the dialog writes to, so the original stays as it was.
        ''' </summary>
        Public Function Clone() As PayItem
            Dim copy = DirectCast(MemberwiseClone(), PayItem)
            copy.PayItemID = New PayItemID With {.ID = PayItemID.ID}
            If AdhocGroup IsNot Nothing Then
                copy.AdhocGroup = New AdhocGroup
                If AdhocGroup.Adhocs IsNot Nothing Then
                    copy.AdhocGroup.Adhocs = AdhocGroup.Adhocs.Select(Function(a) New GEOPayItems.PayItem.AdhocClass With {.Name = a.Name, .Value = a.Value}).ToList()
                End If
            End If
            Return copy
        End Function
    End Class
End Namespace
