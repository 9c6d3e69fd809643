''' <summary>
''' One line of a multi-line pattern: its name, pay item, layer and offset from the base entity (its sign picks the side,
''' as the entity's GetOffsetCurves takes it).
''' </summary>
Public Class classSubLine
    Public Property Name As String = ""
    Public Property PayItemId As String = ""
    Public Property PayItemDescription As String = ""
    Public Property Layer As String = ""
    Public Property Offset As Double

    ''' <summary>The pay item as one text, id then description.</summary>
    Public ReadOnly Property PayItem As String
        Get
            Return (PayItemId & " " & PayItemDescription).Trim()
        End Get
    End Property
End Class
