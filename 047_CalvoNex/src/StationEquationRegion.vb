''' <summary>
''' A run of stations between two station equations (or an end of the alignment): from StationBegin up to StationEnd.
''' </summary>
Public Class StationEquationRegion
    Public StationBegin As Double
    Public StationEnd As Double

    Public Sub New(ByVal stationBegin As Double, ByVal stationEnd As Double)
        Me.StationBegin = stationBegin
        Me.StationEnd = stationEnd
    End Sub
End Class
