Namespace My

    ''' <summary>
    ''' The settings of OTWeb2008: the address of the web service. It points at the stand-in
    ''' server on this machine (stubs/OTWebServer); the program's config file may set another.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8731/OTWebService.asmx")> _
        Public ReadOnly Property OTWeb2008_OTWebService_OTWebService() As String
            Get
                Return CType(Me("OTWeb2008_OTWebService_OTWebService"), String)
            End Get
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.OTWeb2008.My.MySettings
            Get
                Return Global.OTWeb2008.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
