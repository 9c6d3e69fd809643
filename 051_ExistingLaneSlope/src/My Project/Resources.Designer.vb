Namespace My.Resources
    ' The strongly typed My.Resources of "My Project\Resources.resx".
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ExistingLaneSlope.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The picture on the two "pick a station" buttons.</summary>
        Friend ReadOnly Property StationPick() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("StationPick"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
