Imports OblaTec.BW2Global.Transport
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global
Imports System.Collections

Namespace Messages
Public Class DBScriptMessage
    Inherits Message

    Dim m_bytes() As Byte
    Dim m_cacheVersion As Int64
    Dim result As New ResultSet

    ''' <summary>
    ''' The default script timeout is the base 60000 ms, and Timeout adds 5000, giving 65000 ms.
    ''' This lets the server finish the script before the connection gives up.
    ''' </summary>
    Private m_timeout As Integer = MyBase.Timeout()

    Public Sub New(ByVal portal As Portal, ByVal cacheVersion As Int64, ByVal bytes() As Byte)
        MyBase.New(MessageID.DBScriptMessageID, portal)
        Me.m_bytes = bytes
        Me.m_cacheVersion = cacheVersion
    End Sub

    Public Sub New(ByVal portal As Portal, ByVal cacheVersion As Int64, ByVal bytes() As Byte, ByVal compressMode As Integer)
        ' Any compressMode other than 0 asks for a gzip reply.
        MyBase.New(CType(If((compressMode = 0), MessageID.DBScriptMessageID, MessageID.DBScriptMessageCompressResponseID), MessageID), portal)
        Me.m_bytes = bytes
        Me.m_cacheVersion = cacheVersion
    End Sub

    Public ReadOnly Property ResultSet As ResultSet
        Get
            Return result
        End Get
    End Property

    Public Property ScriptTimeout As Integer
        Get
            Return m_timeout
        End Get
        Set
            m_timeout = value
        End Set
    End Property

    Protected Overrides Function Timeout() As Integer
        Return m_timeout + 5000
    End Function

    Protected Overrides Sub OnRequest(ByVal writer As System.IO.BinaryWriter)
        writer.Write(m_bytes)
    End Sub

    Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
        MyBase.OnResponse(reader)
        ' The reply is a run of marker bytes ending at 0. Marker 1 is followed by a table and then
        ' its name; any other marker carries nothing.
        Dim c As Byte = reader.ReadByte

        Dim tables As New Hashtable

        While c <> 0

            If c = 1 Then

                Dim t = New Tools.Table()
                t.CreateFromBinaryReader(reader, True)
                Dim name = reader.ReadString()
                ' Special case - this table is not given, because we don't want to overload the caller with the data
                ' The caller knows that by calling Dbscript on the singleton table, that this table must be given
                If name = "BW2mutMV" Then
                    ' It contains a table of database->last data version - for those cases where we pull from the engine
                    If t.RowCount > 0 AndAlso Portal IsNot Nothing Then
                        ' This table only updates the cache with the version given at construction
                        ' and never reaches the ResultSet. An empty one is ignored.
                        Portal.UpdateCache(t, m_cacheVersion, Nothing)
                    End If
                Else
                    ' A repeated name replaces the earlier table.
                    tables(name) = t
                End If
            End If
            c = reader.ReadByte

        End While
        result.SetTables(tables)
    End Sub

    Public Overrides Function tostring() As String
        Return MyBase.ToString()
    End Function
End Class
End Namespace
