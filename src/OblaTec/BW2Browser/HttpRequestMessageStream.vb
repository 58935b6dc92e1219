' Exposes a byte array as a read-only, seekable stream that calls a progress callback on every
' Read, so an upload body can be streamed while its progress is observed. Seeking and position
' delegate to an inner MemoryStream, while Write and SetLength throw.
Imports System.IO

Namespace Global.OblaTec.BW2Browser
Class HttpRequestMessageStream
    Inherits Stream

    Private ReadOnly memoryStream As MemoryStream
    Private ReadOnly progressCallback As System.Action(Of Integer, Integer, Integer)

    Public Sub New(b() As Byte, progressCallback As System.Action(Of Integer, Integer, Integer))
        MyBase.New()

        ' MemoryStream wraps the caller's array without copying it, so changes to b after
        ' construction show up in later reads.
        memoryStream = New MemoryStream(b)
        Me.progressCallback = progressCallback
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return memoryStream.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return memoryStream.CanSeek
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            ' Reports no write support, consistent with Write and SetLength throwing.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return memoryStream.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return memoryStream.Position
        End Get
        Set(value As Long)
            memoryStream.Position = value
        End Set
    End Property

    Public Overrides Sub Flush()
        memoryStream.Flush()
    End Sub

    Public Overrides Sub SetLength(value As Long)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Return memoryStream.Seek(offset, origin)
    End Function

    ''' <summary>
    ''' The callback receives the caller's buffer offset, the total stream length and the count just
    ''' read. For example, reading a 10-byte array in one call yields (0, 10, 10), and a following
    ''' call at end of stream still fires with 0 as the last argument.
    ''' </summary>
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Dim justRead As Integer = memoryStream.Read(buffer, offset, count)
        progressCallback.Invoke(offset, CInt(memoryStream.Length), justRead)
        Return justRead
    End Function
End Class
End Namespace
