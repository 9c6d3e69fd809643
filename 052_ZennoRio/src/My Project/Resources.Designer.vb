Namespace My.Resources
    ' The strongly typed My.Resources of "My Project\Resources.resx".
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZennoRio.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property CustomerPortal() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CustomerPortal"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RequestCADDSupport() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("RequestCADDSupport"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
