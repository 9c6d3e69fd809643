''' <summary>
''' Reads a Windows-style settings file: [Section] headers and Key=Value lines (';' or '#' starts a comment). Section and
''' key names are matched without regard to case, values are trimmed; the first entry of a key counts.
''' </summary>
Public Class IniFile
    Private ReadOnly path As String

    Public Sub New(path As String)
        Me.path = path
    End Sub

    ''' <summary>The value of the key in the section, or defaultValue when the file, the section or the key is missing.</summary>
    Public Function GetString(section As String, key As String, defaultValue As String) As String
        If Not IO.File.Exists(path) Then Return defaultValue
        Dim current As String = Nothing
        For Each raw As String In IO.File.ReadAllLines(path)
            Dim line As String = raw.Trim()
            If line.Length = 0 OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then Continue For
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                current = line.Substring(1, line.Length - 2).Trim()
            ElseIf current IsNot Nothing AndAlso String.Equals(current, section, StringComparison.OrdinalIgnoreCase) Then
                Dim equals As Integer = line.IndexOf("="c)
                If equals > 0 AndAlso String.Equals(line.Substring(0, equals).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return line.Substring(equals + 1).Trim()
                End If
            End If
        Next
        Return defaultValue
    End Function
End Class
