''' <summary>
''' One material layer of a boring from the material file: the boring's name, the soil type (its layer number), how the
''' depth is given (depth or elevation) and the depth to the layer's bottom.
''' </summary>
Public Class soilbox
    Public boreName As String
    Public boreSoilType As String
    Public boreElevationType As String
    Public boreDepth As Double
End Class
