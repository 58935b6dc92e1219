Namespace Global.OblaTec.BW2Global
''' <summary>
''' The base of a server application: the process-wide log and start-up folder, and per
''' application the database type its storage groups connect to and a table of values its
''' storage groups keep about their databases.
''' </summary>
Public Class Application

    Private m_databaseType As String = ""
    Private m_customData As New Hashtable

    ''' <summary>
    ''' The kind of database behind the storage groups: "SQLServer", "Cache", "MySQL" or "Oracle".
    ''' </summary>
    Public Property DatabaseType() As String
        Get
            Return m_databaseType
        End Get
        Set(ByVal value As String)
            m_databaseType = value
        End Set
    End Property

    Public ReadOnly Property CustomData() As Hashtable
        Get
            Return m_customData
        End Get
    End Property

    ''' <summary>
    ''' The folder the program was started from.
    ''' </summary>
    Public Shared ReadOnly Property StartupPath() As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public Shared Sub log(ByVal s As String)
        Console.Out.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & s)
    End Sub

    Public Shared Sub logError(ByVal s As String)
        Console.Error.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ERROR " & s)
    End Sub
End Class
End Namespace
