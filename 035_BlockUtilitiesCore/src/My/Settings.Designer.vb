Namespace My

    ''' <summary>
    ''' The window's settings; frmShowBlocks reads them from BlockUtilitiesCore.dll.config beside the DLL.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BlockPath() As String
            Get
                Return CType(Me("BlockPath"), String)
            End Get
            Set(value As String)
                Me("BlockPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property TemplatePath() As String
            Get
                Return CType(Me("TemplatePath"), String)
            End Get
            Set(value As String)
                Me("TemplatePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BaseTemplate() As String
            Get
                Return CType(Me("BaseTemplate"), String)
            End Get
            Set(value As String)
                Me("BaseTemplate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BaseBlock() As String
            Get
                Return CType(Me("BaseBlock"), String)
            End Get
            Set(value As String)
                Me("BaseBlock") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Instruction1() As String
            Get
                Return CType(Me("Instruction1"), String)
            End Get
            Set(value As String)
                Me("Instruction1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property S1() As String
            Get
                Return CType(Me("S1"), String)
            End Get
            Set(value As String)
                Me("S1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property S2() As String
            Get
                Return CType(Me("S2"), String)
            End Get
            Set(value As String)
                Me("S2") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.BlockUtilitiesCore.My.MySettings
            Get
                Return Global.BlockUtilitiesCore.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
