''' <summary>The parapet's three-way parameters: TernarySide names the values of Side (0 - RT; 1 - LT).</summary>
Public NotInheritable Class CIPParapetTernaryParameter

    Public Enum TernarySide
        LT = 1
    End Enum

End Class
