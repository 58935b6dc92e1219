Imports System.Threading
Imports System.Threading.Tasks
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.Security

Public Class InfoAndMessageFindsTests

    ''' <summary>
    ''' An external solution loaded with no stored developer list has the logged-in user as its
    ''' developer, so that user owns it.
    ''' </summary>
    <Fact>
    Public Sub BusinessSolutionInfo_WithoutDeveloperListTheUserOwnsTheSolution()
        Dim p = LoggedInPortal.Begin()
        ' The user's GUID is replaced by a fixed value for this test and put back in Finally, so
        ' the change does not outlast the test.
        Dim previous As String = p.User.m_GUID
        p.User.m_GUID = "9c1e4b2a-0054-4f80-8a11-3d2c1b0a9f80"
        Try
            Const solutionGuid As String = "b7e5a0c2-0054-4e80-9d1f-5a2f0e7c1d80"
            ' Type 1, unlike the 0 that FormWithControl uses for its own solution, loads the
            ' solution as external, and the row has no developer list column, which is the case
            ' under test.
            FormWithControl.Configure(p.ConfigurationInfo.BusinessSolutionInfos, 54080, solutionGuid, FormWithControl.Row("Type", 1, "ManagingPortalGUID", "", "Name", "External"))
            ' The check reads User.GUID, while the test set the m_GUID field, so it also shows
            ' that the property returns the field.
            Assert.True(p.ConfigurationInfo.BusinessSolutionInfos(solutionGuid).IsSolutionOwner(p.User.GUID))
        Finally
            p.User.m_GUID = previous
        End Try
    End Sub

    ''' <summary>
    ''' A property table with a UniqueStatement column (and no UpdateStatement column) gives the
    ''' property its unique statement.
    ''' </summary>
    <Fact>
    Public Sub PropertyInfos_ReadsTheUniqueStatement()
        LoggedInPortal.Begin()
        ' Row makes a one-row table of string columns; it has a UniqueStatement column and no
        ' UpdateStatement column.
        Dim t = FormWithControl.Row("PropertyName", "Customer_Code", "Default", "", "Min", "", "Max", "", "BrowseGUID", "",
                                    "ValidationRuleSQL", "", "UpdateParent", "", "Tag1", "", "Tag2", "", "Tag3", "",
                                    "Description", "", "Read", "", "Write", "", "UniqueStatement", "SELECT 1 FROM tCustomer WHERE Code = @Value")
        Dim infos As New Infos.PropertyInfos()
        ' ReadFromBytes reads the table's serialized form from GetBytes, not the Table object
        ' itself.
        infos.ReadFromBytes(t.GetBytes())
        Assert.Equal("SELECT 1 FROM tCustomer WHERE Code = @Value", infos("Customer_Code").m_UniqueStatement)
    End Sub

    ''' <summary>
    ''' The reply is deliberately long, so the compressed payload really differs from the plain one.
    ''' </summary>
    Private Const ReplyText As String = "a reply long enough to be compressed by the server, a reply long enough to be compressed by the server"

    ''' <summary>A connection that compresses, answering as the server does (IOHandler).</summary>
    Public Class CompressingServer
        Implements Transport.Connection, Transport.IConnectionCompressable

        Public Event SendProgress(sent As Integer, total As Integer) Implements Transport.Connection.SendProgress
        Public Event ReceiveProgress(received As Integer, total As Integer) Implements Transport.Connection.ReceiveProgress
        Public Event Closed() Implements Transport.Connection.Closed
        Public Property Timeout As Integer Implements Transport.Connection.Timeout

        Public Sub Init(portal As Portal) Implements Transport.Connection.Init
        End Sub

        ''' <summary>
        ''' The reply frame is a zero byte, then the payload length as an Int32, then the payload;
        ''' the payload is ReplyText written as a length-prefixed string.
        ''' </summary>
        Public Function SendRequest(b() As Byte) As Byte() Implements Transport.Connection.SendRequest
            Dim flags As Byte = b(0)
            Dim body As New MemoryStream()
            Dim bw As New BinaryWriter(body)
            bw.Write(ReplyText)
            bw.Flush()
            Dim payload As Byte() = body.ToArray()
            ' Flag 4 without flag 2: the reply is compressed with no encryption or MAC.
            If (flags And 2) = 0 AndAlso (flags And 4) <> 0 Then
                ' Encrypt is called with no encryption and no MAC, so GZip is the only step
                ' applied to the payload.
                payload = New CryptoProvider().Encrypt(payload, CryptoProvider.PublicKey(), EncryptionMethod.None, CompressionMethod.GZip, MessageAuthenticationMethod.None)
            End If
            Dim reply As New MemoryStream()
            Dim rw As New BinaryWriter(reply)
            rw.Write(CByte(0))
            rw.Write(payload.Length)
            rw.Write(payload)
            rw.Flush()
            Return reply.ToArray()
        End Function

        Public Function SendRequestAsync(b() As Byte, cancelToken As CancellationToken) As Task(Of Byte()) Implements Transport.Connection.SendRequestAsync
            ' The async path wraps the synchronous reply, and the cancellation token is not used.
            Return Task.FromResult(SendRequest(b))
        End Function

        Public ReadOnly Property MustEncrypt As Boolean Implements Transport.Connection.MustEncrypt
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' MustEncrypt False together with MustCompress True narrows the case under test to
        ''' compression alone.
        ''' </summary>
        Public ReadOnly Property MustCompress As Boolean Implements Transport.IConnectionCompressable.MustCompress
            Get
                Return True
            End Get
        End Property

        Public Sub Close() Implements Transport.Connection.Close
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Private Class ReplyMessage
        Inherits Messages.Message
        Public Reply As String

        Public Sub New(portal As Portal)
            MyBase.New(OblaTec.BW2Global.Transport.MessageID.ServerRPCID, portal)
        End Sub

        ''' <summary>
        ''' The request carries no body of its own, so the server only needs the flag byte.
        ''' </summary>
        Protected Overrides Sub OnRequest(writer As BinaryWriter)
        End Sub

        Protected Overrides Sub OnResponse(reader As BinaryReader)
            ' The reply matches only if the compressed payload was unpacked before this
            ' length-prefixed string is read.
            Reply = reader.ReadString()
        End Sub

        Protected Overrides Function CreateConnection() As Transport.Connection
            ' The message talks to the in-process CompressingServer instead of a network
            ' transport.
            Return New CompressingServer()
        End Function
    End Class

    ''' <summary>
    ''' Over a connection that compresses, the server's compressed reply is read as it was sent.
    ''' </summary>
    <Fact>
    Public Sub Message_ReadsTheCompressedReplyOfACompressingConnection()
        Dim m As New ReplyMessage(LoggedInPortal.Begin())
        ' Request builds the request, sends it through CreateConnection's connection, and hands
        ' the reply to OnResponse.
        m.Request()
        Assert.Equal(ReplyText, m.Reply)
    End Sub

End Class
