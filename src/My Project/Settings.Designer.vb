Namespace My

    ''' <summary>
    ''' The program's stored settings: the one encrypted configuration string.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property configuration() As String
            Get
                Return CType(Me("configuration"), String)
            End Get
            Set(value As String)
                Me("configuration") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.FTP_Instr_Sync_CLI.My.MySettings
            Get
                Return Global.FTP_Instr_Sync_CLI.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
