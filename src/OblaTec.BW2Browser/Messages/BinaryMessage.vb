' Sends a prebuilt byte array as the request body and keeps every byte that remains after the base
' header as the reply.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Transport
Imports System.IO

Namespace Messages
	Public Class BinaryMessage
        Inherits Message

        Private m_req As Byte(), m_reply As Byte()

        Public Sub New(ByVal msgtype As MessageID, ByVal request As Byte(), ByVal portal As Portal)
            MyBase.New(msgtype, portal)
            Me.m_req = request
        End Sub


        ''' <exclude /><remarks>Do not use publically</remarks>
        Protected Overrides Sub OnRequest(ByVal writer As BinaryWriter)
            ' Write(Byte()) writes the raw bytes with no length prefix.
            writer.Write(Me.m_req)
        End Sub

        ''' <exclude /><remarks></remarks>
        Protected Overrides Sub OnResponse(ByVal reader As BinaryReader)
            MyBase.OnResponse(reader)
            ' The reply length is whatever the stream still holds past the current position; Reply
            ' stays Nothing until a response has been read.
            Dim length As Integer = CInt(reader.BaseStream.Length - reader.BaseStream.Position)
            Me.m_reply = reader.ReadBytes(length)
        End Sub

        Public ReadOnly Property Reply() As Byte()
            Get
                Return Me.m_reply
            End Get
        End Property

    End Class

End Namespace
