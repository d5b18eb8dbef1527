Namespace My

    ''' <summary>
    ''' The project's settings (Settings.settings): ConnectionString, read from the connectionStrings
    ''' entry "WGRSMSService.My.MySettings.ConnectionString" of WGRSMSService.exe.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=127.0.0.1,1433;Initial Catalog=TALVITRAData;User ID=sa;Password=sa")>
        Public ReadOnly Property ConnectionString() As String
            Get
                Return CType(Me("ConnectionString"), String)
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.WGRSMSService.My.MySettings
            Get
                Return Global.WGRSMSService.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
