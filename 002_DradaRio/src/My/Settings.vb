Namespace My

    ''' <summary>
    ''' The application's settings: the SOAP service's URL and the host mainTimer pings, read from App.config.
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
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8089/Alerter.asmx")>
        Public ReadOnly Property DradaRio_welberio_alerter_Alerter() As String
            Get
                Return CType(Me("DradaRio_welberio_alerter_Alerter"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("area3.dradario.example")>
        Public ReadOnly Property PingHost() As String
            Get
                Return CType(Me("PingHost"), String)
            End Get
        End Property

    End Class

End Namespace
