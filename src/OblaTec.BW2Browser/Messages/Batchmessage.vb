' Bundles several messages into one request. Add queues them, and OnRequest writes their count and
' then each message's request data in the order they were added. Only the base class handles the
' response; the bundled messages' own OnResponse is not called here.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Transport
Imports System.IO

Namespace Messages

	''' <summary>
	''' Sends several messages as one batch.
	''' </summary>
	''' <remarks>
	'''     Do not use publically
	''' </remarks>
	Public Class BatchMessage
        Inherits Message

        Private m_statements As ArrayList

        Public Sub New(ByVal portal As Portal)
            MyBase.New(MessageID.BatchMessageID, portal)
            Me.m_statements = New ArrayList
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Me.m_statements.Count
            End Get
        End Property

        Public Sub Add(ByVal trx As Message)
            Me.m_statements.Add(trx)
        End Sub

        ''' <exclude></exclude>
        Protected Overrides Sub OnRequest(ByVal writer As BinaryWriter)
            ' The count comes first as an Int32, so the receiving side knows how many bundled
            ' requests follow.
            writer.Write(Me.m_statements.Count)
            For i As Integer = 0 To Me.m_statements.Count - 1
                ' Every queued entry must be a non-Nothing Message, because the cast and the call
                ' both assume one.
                CType(m_statements(i), Message).CallOnRequest(writer)
            Next
        End Sub

        ''' <exclude></exclude>
        Protected Overrides Sub OnResponse(ByVal reader As BinaryReader)
            MyBase.OnResponse(reader)
        End Sub

        Public Overrides Function ToString() As String
            Return MyBase.ToString() & " SQL=" & Me.m_statements.ToString
        End Function
    End Class

End Namespace
