Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ' The licensing web service; the default names no reachable host. A host's .config file
        ' (applicationSettings, devMELMEFEN.My.MySettings) can point it elsewhere.
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://licensing.example/broadsoftlicensing/licensingservice.asmx")>
        Public ReadOnly Property MELMEFEN_BroadworksReg_LicensingService() As String
            Get
                Return CType(Me("MELMEFEN_BroadworksReg_LicensingService"), String)
            End Get
        End Property

        ' The cloud contacts web API, with its trailing slash.
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://apps.galnotec.example/cloudcontacts/api/v1/")>
        Public ReadOnly Property CloudUrl() As String
            Get
                Return CType(Me("CloudUrl"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.devMELMEFEN.My.MySettings
            Get
                Return Global.devMELMEFEN.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
