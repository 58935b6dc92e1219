' Adds Portal's event delegate types and two nested helpers, plus an uncached table fetch with
' retries. CacheUpdateStruct exposes its per-index lists as integers and a string array.
' CacheException records its creation time so that a holder can tell when it is a minute old.
' GetTableNoCacheUpdateAsync runs one select in a fresh DBScript with automatic cache update off,
' making up to three tries. Each try gets a longer timeout, and it retries only on IO timeouts.
Imports System.Data.SqlClient
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Scripting

Imports Nortavex.ObjectModel
Imports System.Threading
Imports OblaTec.BW2Browser.UserInterface
Imports System.Threading.Tasks


Partial Public Class Portal

    Public Delegate Sub GlobalEventEventHandler(ByVal e As BW2GlobalEvent)
    Public Delegate Sub ServerEventEventHandler(ByVal se As ServerEvent)
    Public Delegate Sub TranslationChangedEventHandler(ByVal ID As Long, ByVal Key As String)
    Public Delegate Sub ItemReadChangedEventHandler(ByVal ID As Long)
    Public Delegate Sub DesignStyleChangedEventHandler()
    Public Delegate Sub ServerEventUpdateCompleteEventHandler()
    Public Delegate Sub LanguageChangedEventHandler()
    Public Delegate Sub SecurityChangedEventHandler()
    Private Delegate Sub LocalClientCB(ByVal seList As ArrayList)
    Private Delegate Sub ServerPushClientCB(ByVal t As Table)

    Partial Friend Class CacheUpdateStruct

        Default Friend ReadOnly Property Offset(ByVal index As Integer) As Integer
            Get
                ' Converts the field_ix entry at the index to Integer.
                Return CInt(field_ix(index))
            End Get
        End Property

        Friend ReadOnly Property Name(ByVal index As Integer) As Integer
            Get
                ' Despite its name, returns the field_prop entry as an Integer.
                Return CInt(field_prop(index))
            End Get
        End Property

        Friend ReadOnly Property RealFields() As String()
            Get
                Return CType(real_fields.ToArray(GetType(String)), String())
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The time is taken in the constructor; IsExpired turns True once a full minute has passed
    ''' since then.
    ''' </summary>
    Private Class CacheException
        Inherits Exception

        Private m_time As DateTime

        Public Sub New(ByVal text As String)

            MyBase.New(text)

            m_time = Date.Now
        End Sub

        Public Function IsExpired() As Boolean
            Return Date.Now.Subtract(m_time).TotalMinutes >= 1
        End Function
    End Class


    Public Async Function GetTableNoCacheUpdateAsync(Statement As String, cancelToken As CancellationToken) As Task(Of Table)
        Dim t1 As Date
        If LogGetTables Then
            t1 = Date.Now
        End If
        For try_count As Integer = 1 To 3
            Using dbs As New DBScript(Me)
                dbs.AutomaticCacheUpdate = False
                ' Grows by TimeoutPerTableTry per try. With the defaults this is 25000, 55000 and
                ' 85000 ms, and the command timeout becomes min(40000, max(total − 2000, 5000)),
                ' giving 23000, 40000 and 40000.
                dbs.Timeout = PortalSettings.TimeoutPerTable + PortalSettings.TimeoutPerTableTry * (try_count - 1) + PortalSettings.TimeoutPerTableStatement
                dbs.AddCommandTimeout(Math.Min(PortalSettings.TimeoutPerDBCommand, Math.Max(dbs.Timeout - 2000, 5000)))
                Dim query = Statement
                ' The marker comment skips the snapshot isolation and is stripped from the query
                ' text; the original Statement is still used in log and error text.
                If Statement.IndexOf("/*ISOLATION:STANDARD*/") < 0 Then
                    If PortalSettings.GetTablesAsSnapShot Then
                        dbs.AddIsolationLevel("SNAPSHOT")
                    End If
                Else
                    query = Statement.Replace("/*ISOLATION:STANDARD*/", "")
                End If
                dbs.AddSelect("query", query)
                Try
                    Dim rset = Await dbs.ExecuteAsync(cancelToken)
                    Dim t = rset.GetTable("query")
                    If t Is Nothing Then
                        Throw New BW2Exception("Query failed: " & Statement)
                    End If
                    If LogGetTables Then
                        Dim t2 = Date.Now
                        Trace.LogTiming(Format(t2, "HH:mm:ss.ffff") & " GetTableNoCacheUpdate (" & t.RowCount & ") " & Statement, CInt(t2.Subtract(t1).TotalMilliseconds))
                    End If
                    Return t
                Catch ex As BW2IOException When try_count < 3 AndAlso ex.Message.IndexOf("timeout", StringComparison.InvariantCultureIgnoreCase) >= 0
                    Trace.Log("GetTable timeout. Try=" & try_count, Me)
                    ' Rnd() is below 1, so the pause is under 2000 ms after the first try and
                    ' under 4000 ms after the second.
                    Threading.Thread.Sleep(CInt(Rnd() * 2000 * try_count))
                End Try
            End Using
        Next
    End Function

End Class
