' Gives import items an ODBC source to read from and helpers that turn source fields into suite
' values. ConnectToDataSource must run first, because GetDataReader and GetDataSet both build
' commands on the connection it stores. TrySetDimensionProperty matches a source text against
' cached item texts to set an ID property. OnDispose closes the connection.
Imports System.Data.Odbc
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Interfaces
Public Class ImportBase
    Inherits BusinessItem

    ''' <summary>
    ''' Assigned only by ConnectToDataSource.
    ''' </summary>
    Private m_Connection As IDbConnection
    Protected ResolveIDs As New Hashtable

    Protected Sub ConnectToDataSource(ByVal DSN As String)
        Dim cn As IDbConnection = New OdbcConnection(DSN)
        ' The connection is opened before it is stored, so a failed Open leaves any earlier
        ' connection in place.
        cn.Open()
        m_Connection = cn
    End Sub

    Protected Function GetDataReader(ByVal Statement As String) As IDataReader
        Dim cmd As IDbCommand = m_Connection.CreateCommand()
        cmd.CommandText = Statement
        cmd.Connection = m_Connection

        Return cmd.ExecuteReader()
    End Function

    Protected Function GetDataSet(ByVal Statement As String) As BW2DataSet
        Dim cmd As IDbCommand = m_Connection.CreateCommand()
        cmd.CommandText = Statement
        cmd.Connection = m_Connection

        ' The cast works because ConnectToDataSource always creates an OdbcConnection.
        Dim da As IDbDataAdapter = New OdbcDataAdapter(CType(cmd, OdbcCommand))
        Dim ds As DataSet = New BW2DataSet()
        da.Fill(ds)

        Return CType(ds, BW2DataSet)
    End Function

    Protected Function GetString(ByVal o As Object) As String
        If IsDBNull(o) Then
            Return ""
        Else
            ' Appending "" turns a Nothing result into "".
            Return CStr(o) & ""
        End If
    End Function

    Protected Function GetBoolean(ByVal o As Object) As Boolean
        If IsDBNull(o) Then
            Return False
        Else
            Return CBool(o)
        End If
    End Function

    ''' <summary>
    ''' Compares texts without regard to case, and the first match sets the property. With no match,
    ''' the property name and source are written to the console and the property is left unchanged.
    ''' </summary>
    Protected Sub TrySetDimensionProperty(ByVal p As BusinessProperty, ByVal Source As String, ByVal CacheFormat As String)
        If Not Source = "" Then
            Dim arrIDs As Long() = Portal.Cache.GetCachedIDs(Portal.GetItemIDbyGUID(p.BrowseGUID))
            For i As Integer = 0 To (arrIDs.Length - 1)
                If String.Equals(Source, Portal.Cache.GetItemText(arrIDs(i), CacheFormat), StringComparison.InvariantCultureIgnoreCase) Then
                    p.Value = arrIDs(i)
                    Exit Sub
                End If
            Next

            Console.WriteLine(p.Name & ": " & Source)
        End If
    End Sub

    Protected Overrides Sub OnDispose()
        Try
            ' If no connection was opened, this throws and the empty Catch swallows it.
            m_Connection.Close()
            m_Connection.Dispose()
            m_Connection = Nothing

        Catch
        End Try
    End Sub

End Class
End Namespace
