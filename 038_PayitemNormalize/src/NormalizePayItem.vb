Public Class NormalizePayItem
    ''' <summary>
    ''' Hyphens count as spaces and the input is split into at most three numeric groups, each
    ''' padded by the helpers below; e.g. "A12-5" keeps prefix A, pads 12 to 0012 and 5 to "  5",
    ''' giving "A0012  5". Any other shape, or any thrown exception, returns the input unchanged.
    ''' </summary>
    Public Shared Function Normalize(ByVal PayItemId As String) As String
        Try
            Dim _letter As String
            If PayItemId IsNot Nothing Then
                Dim payitem As String = Compress(PayItemId.Replace("-", " ").Trim())
                If payitem = "" Then Return PayItemId
                _letter = ""
                Dim PI() = Split(payitem, " ")
                ' Only a single leading letter is taken as a prefix; if the first group was that
                ' letter alone, PI(0) becomes empty, fails IsNumeric and the original is returned.
                If Char.IsLetter(PI(0).Substring(0, 1)) Then
                    _letter = PI(0).Substring(0, 1)
                    PI(0) = PI(0).Substring(1)
                End If
                Select Case PI.Count
                    Case 1
                        If IsNumeric(PI(0)) Then
                            Return _letter & PayItemPart1(PI(0))
                        End If
                    Case 2
                        If IsNumeric(PI(0)) And IsNumeric(PI(1)) Then
                            Dim o As String = PayItemPart1(PI(0))
                            Dim l As Integer = o.Length
                            Return _letter & o & PayItemPart2(PI(1), l)
                        End If
                    Case 3
                        If IsNumeric(PI(0)) And IsNumeric(PI(1)) And IsNumeric(PI(2)) Then
                            Dim l As Integer
                            ' l carries the running length so each later helper can refuse output
                            ' that would pass ten characters.
                            Dim o1 As String = PayItemPart1(PI(0)) : l = o1.Length
                            Dim o2 As String = PayItemPart2(PI(1), l) : l += o2.Length
                            Dim o3 As String = PayItemPart3(PI(2), l)
                            Return _letter & o1 & o2 & o3
                        End If
                End Select
            End If
        Catch ex As Exception
            Return PayItemId
        End Try
        Return PayItemId
    End Function


    ''' <summary>
    ''' A space is kept only when the next character is not a space, so each run of spaces shrinks
    ''' to its last one; Mid past the end returns an empty string, so the final index is safe.
    ''' </summary>
    Private Shared Function Compress(ByVal input As String) As String
        Dim result As String = ""
        Try
            For i As Integer = 1 To input.Length
                If Mid(input, i, 1) = " " Then
                    If Not Mid(input, i + 1, 1) = " " Then
                        result = result & Mid(input, i, 1)
                    End If
                Else
                    result = result & Mid(input, i, 1)
                End If
            Next
            Return result

        Catch ex As Exception
            result = input
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Outputs are always 4, 7 or 10 characters: up to four digits are zero-padded, while longer
    ''' values get spaces inserted after the fourth or seventh digit, e.g. "12345" becomes "1234
    ''' 5".
    ''' </summary>
    Private Shared Function PayItemPart1(ByVal _p As String) As String
        Dim pl As Integer = 0
        pl = _p.Length
        If pl = 0 Then Throw New Exception("Empty Pay Item string")
        If pl <= 4 Then Return "0000".Substring(0, 4 - pl) & _p
        If pl <= 7 Then Return _p.Substring(0, 4) & "   ".Substring(0, 7 - pl) & _p.Substring(4)
        If pl <= 10 Then Return _p.Substring(0, 7) & "   ".Substring(0, 10 - pl) & _p.Substring(7)
        Throw New Exception("Pay Item length too long.")
    End Function
    ''' <summary>
    ''' Pads to 3 or 6 characters, but only when the running length leaves room: 3 needs l at most
    ''' 7, 6 needs l at most 4, so the total never exceeds ten.
    ''' </summary>
    Private Shared Function PayItemPart2(ByVal _p As String, ByVal _l As Integer) As String
        Dim pl As Integer = 0
        pl = _p.Length
        If pl = 0 Then Return ""
        If pl <= 3 Then
            If _l > 7 Then Throw New Exception("Pay Item length too long or invalid.")
            Return "   ".Substring(0, 3 - pl) & _p
        End If
        If pl <= 6 Then
            If _l > 4 Then Throw New Exception("Pay Item length too long or invalid.")
            Return "   ".Substring(0, 6 - pl) & _p
        End If
        Throw New Exception("Pay Item length too long or invalid.")
    End Function
    ''' <summary>
    ''' Same width rules as PayItemPart2, applied to the length after both earlier groups.
    ''' </summary>
    Private Shared Function PayItemPart3(ByVal _p As String, ByVal _l As Integer) As String
        Dim pl As Integer = 0
        pl = _p.Length
        If pl = 0 Then Return ""
        If pl <= 3 Then
            If _l > 7 Then Throw New Exception("Pay Item length too long or invalid.")
            Return "   ".Substring(0, 3 - pl) & _p
        End If
        If pl <= 6 Then
            If _l > 4 Then Throw New Exception("Pay Item length too long or invalid.")
            Return "   ".Substring(0, 6 - pl) & _p
        End If
        Throw New Exception("Pay Item length too long or invalid.")
    End Function

End Class
