Namespace My
    ''' <summary>
    ''' The add-in's settings (user-scoped values may be changed in its .config): the block names and layers, the block
    ''' libraries (file names under the add-in's ..\..\Data\Blocks, or full paths) and the ProgID of Civil 3D's
    ''' application object, whose event viewer takes the informational messages.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("BoreSection")>
        Public Property SectionBlockName() As String
            Get
                Return CType(Me("SectionBlockName"), String)
            End Get
            Set(value As String)
                Me("SectionBlockName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("BorePlan")>
        Public Property PlanBlockName() As String
            Get
                Return CType(Me("PlanBlockName"), String)
            End Get
            Set(value As String)
                Me("PlanBlockName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("BoreHoleBlocks.dwg")>
        Public Property BoreHoleBlockLibrary() As String
            Get
                Return CType(Me("BoreHoleBlockLibrary"), String)
            End Get
            Set(value As String)
                Me("BoreHoleBlockLibrary") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("GeotechBlocks.dwg")>
        Public Property GeotechBlockLibrary() As String
            Get
                Return CType(Me("GeotechBlockLibrary"), String)
            End Get
            Set(value As String)
                Me("GeotechBlockLibrary") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Water0h")>
        Public Property Water0hour() As String
            Get
                Return CType(Me("Water0hour"), String)
            End Get
            Set(value As String)
                Me("Water0hour") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Water24h")>
        Public Property Water24hour() As String
            Get
                Return CType(Me("Water24hour"), String)
            End Get
            Set(value As String)
                Me("Water24hour") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("C-GEOT-SECT")>
        Public Property SectionBlockLayer() As String
            Get
                Return CType(Me("SectionBlockLayer"), String)
            End Get
            Set(value As String)
                Me("SectionBlockLayer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("C-GEOT-BORE")>
        Public Property PlanBlockLayer() As String
            Get
                Return CType(Me("PlanBlockLayer"), String)
            End Get
            Set(value As String)
                Me("PlanBlockLayer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("AeccXUiLand.AeccApplication")>
        Public Property AeccVersion() As String
            Get
                Return CType(Me("AeccVersion"), String)
            End Get
            Set(value As String)
                Me("AeccVersion") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.CalvoNex.My.MySettings
            Get
                Return Global.CalvoNex.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
