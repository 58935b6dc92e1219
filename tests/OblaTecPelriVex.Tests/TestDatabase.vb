Imports System.Data.Odbc
Imports OblaTec.PelriVex.Transactions

''' <summary>
''' The database the tests run against: the one src/OblaTec.PelriVex/run-server.sh starts (with
''' PELRIVEX_DB_ONLY=1), named by PELRIVEX_CONNECT or else found at its default socket.
''' </summary>
Friend Module TestDatabase

    Friend Const PortalGuid As String = "5e0b7c1a-3d64-4f0e-9a51-2c8f4d7e6b13"

    Friend ReadOnly Property ConnectString As String
        Get
            Dim cs As String = Environment.GetEnvironmentVariable("PELRIVEX_CONNECT")
            If Not String.IsNullOrEmpty(cs) Then Return cs
            Dim dir As New DirectoryInfo(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location))
            Do Until dir Is Nothing OrElse Directory.Exists(Path.Combine(dir.FullName, "src", "OblaTec.PelriVex"))
                dir = dir.Parent
            Loop
            Dim sock As String = Path.Combine(dir.FullName, "src", "OblaTec.PelriVex", ".data", "mysqld.sock")
            Return "Driver={MariaDB Unicode};Socket=" & sock & ";Database=pelrivex;User=root"
        End Get
    End Property

    ''' <summary>
    ''' An application with the test portal; a stopped portal starts no timers nor event polling.
    ''' </summary>
    Friend Function NewApplication(Optional ByVal running As Boolean = False) As Application
        Dim app As New Application("MySQL")
        app.AddPortal(PortalGuid, ConnectString, If(running, "", "Stopped"))
        Return app
    End Function

    ''' <summary>
    ''' Runs a statement on a connection of its own, outside the server's storage groups.
    ''' </summary>
    Friend Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        Using conn As New OdbcConnection(ConnectString)
            conn.Open()
            Using cmd As OdbcCommand = conn.CreateCommand()
                cmd.CommandText = sql
                For Each v As Object In values
                    cmd.Parameters.AddWithValue("p", v)
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A user of its own for a test, and its open session row; returns the session.
    ''' </summary>
    Friend Function NewSession(ByVal app As Application) As Session
        Dim userCode As String = "test-" & Guid.NewGuid().ToString("N")
        Dim itemGuid As String = Guid.NewGuid().ToString()
        Scalar("INSERT INTO tbw2Items (Item_Guid) VALUES (?)", itemGuid)
        Dim userID As Long = CLng(Scalar("SELECT Item_ID FROM tbw2Items WHERE Item_Guid = ?", itemGuid))
        Scalar("INSERT INTO tbw2Users (User_ID, User_Code) VALUES (?, ?)", userID, userCode)
        Dim sess As New Session(app)
        sess.m_Portal = PortalGuid
        sess.m_Guid = Guid.NewGuid()
        sess.m_UserID = userID
        sess.m_UserName = userCode
        Scalar("INSERT INTO tbw2Sessions (Session_Guid, Session_User_ID) VALUES (?, ?)", sess.m_Guid.ToString(), userID)
        sess.m_ID = CLng(Scalar("SELECT Session_ID FROM tbw2Sessions WHERE Session_Guid = ?", sess.m_Guid.ToString()))
        Return sess
    End Function
End Module

<CollectionDefinition("database", DisableParallelization:=True)>
Public Class DatabaseCollection
End Class
