Option Strict Off
Option Explicit On

Namespace My

    ''' <summary>
    ''' The server's settings, read from the application's .config file (applicationSettings,
    ''' section OblaTec.PelriVex.My.MySettings).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' The address of the BW2DBAccess web service that script commands marked for web
        ''' database access are sent to.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property PelriVex_BW2WebDBAccess_BW2DBAccess() As String
            Get
                Return CType(Me("PelriVex_BW2WebDBAccess_BW2DBAccess"), String)
            End Get
        End Property

        ''' <summary>
        ''' The LDAP path of the directory that Windows logons are checked against.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property LdapPath() As String
            Get
                Return CType(Me("LdapPath"), String)
            End Get
        End Property

        ''' <summary>
        ''' The TCP port on 127.0.0.1 the server answers io.bw2 requests on.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("8090")>
        Public ReadOnly Property Port() As Integer
            Get
                Return CType(Me("Port"), Integer)
            End Get
        End Property

        ''' <summary>
        ''' The kind of database: SQLServer, or MySQL, Oracle or Cache through ODBC.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("MySQL")>
        Public ReadOnly Property DatabaseType() As String
            Get
                Return CType(Me("DatabaseType"), String)
            End Get
        End Property

        ''' <summary>
        ''' The guid of the portal the server serves.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property PortalGuid() As String
            Get
                Return CType(Me("PortalGuid"), String)
            End Get
        End Property

        ''' <summary>
        ''' The connect string of the portal's database.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property ConnectString() As String
            Get
                Return CType(Me("ConnectString"), String)
            End Get
        End Property
    End Class
End Namespace
