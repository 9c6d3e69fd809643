Namespace My.Resources

    ''' <summary>
    ''' The window's button images (My/Resources/*.png through Resources.resx).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("MLineToolCore.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property SelectEntity() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SelectEntity"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Refresh() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Refresh"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PickStation() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PickStation"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
