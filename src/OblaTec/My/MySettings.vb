Namespace My
    ''' <summary>
    ''' The application settings of the connection part: the address of the portal server's web
    ''' application service. The application's configuration file sets it; the default is the
    ''' local machine.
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
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/BW2WebAppService.asmx")>
        Public ReadOnly Property SolmeTia_BW2WebAppService_BW2WebAppService() As String
            Get
                Return CType(Me("SolmeTia_BW2WebAppService_BW2WebAppService"), String)
            End Get
        End Property
    End Class
End Namespace
