''' <summary>
''' Holds one annotation scale as a name and its numeric value. The parameterless constructor leaves
''' the name Nothing and the value zero until they are set.
''' </summary>
Public Class Scale
    Private _scaleName As String
    Private _scaleValue As Double

    Public Property ScaleName() As String
        Get
            Return _scaleName
        End Get
        Set(ByVal value As String)
            _scaleName = value
        End Set
    End Property

    Public Property ScaleValue() As Double
        Get
            Return _scaleValue
        End Get
        Set(ByVal value As Double)
            _scaleValue = value
        End Set
    End Property

    Sub New()

    End Sub

    Sub New(ByVal name As String, ByVal value As Double)
        Me.ScaleName = name
        Me.ScaleValue = value
    End Sub

End Class
