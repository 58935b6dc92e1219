Imports System.IO

''' <summary>
''' The message handling as it is, with nothing added: it reads and writes nothing around a
''' request and does not hold back server events.
''' </summary>
Public Class DefaultExtendedMessageHandler
    Implements IExtendedMessageHandler

    Public Sub BeginRequest(messageReader As BinaryReader, session As Session, requestId As Long) Implements IExtendedMessageHandler.BeginRequest
    End Sub

    Public Sub EndRequest(messageWriter As BinaryWriter, requestId As Long) Implements IExtendedMessageHandler.EndRequest
    End Sub

    Public Function WaitServerEvents() As Integer Implements IExtendedMessageHandler.WaitServerEvents
        Return 0
    End Function
End Class
