' Asks the server for events newer than the portal's LastServerEventID, loads the returned payload
' into a Table and hands it to Portal.InvokeServerEvents. LastServerEventID advances only after
' the payload has loaded, so after any failure the next request asks again from the same id.
Imports OblaTec.BW2Global.Transport
Imports System.IO
Imports OblaTec.BW2Browser.Tools

Namespace Messages	
	Friend Class ServerEventMessage
        Inherits Message

        Public Sub New(ByVal portal As Portal)
            MyBase.New(MessageID.ServerEventMessageID, portal)
        End Sub

        Protected Overrides Sub OnRequest(ByVal writer As System.IO.BinaryWriter)
            writer.Write(Me.Portal.LastServerEventID)
        End Sub

        Protected Overrides Sub OnResponse(ByVal reader As System.IO.BinaryReader)
            Dim tab As New Table
            ' The response begins with the new last event id as an Int64, and every remaining byte
            ' is table data.
            Dim lastServerEventID As Int64 = reader.ReadInt64()
            Dim length As Integer = CInt(reader.BaseStream.Length - reader.BaseStream.Position)
            Dim data As Byte() = Nothing
            Try
                data = reader.ReadBytes(length)
                tab.SetBytes(data)
            Catch el As OutOfMemoryException
                ' When memory runs out, the id, the length, the bytes read and whether the stream
                ' still held data are logged, and the method returns without changing the portal's
                ' state.
                Me.Portal.Trace.BW2Trace(el, Me)
                Me.Portal.Trace.Log("Last ServerEvent: " & lastServerEventID & ", length=" & length, Me)
                Me.Portal.Trace.Log("Byte()={" & TextConverter.ByteArrayToText(data) & "}", Me)
                'auch protokollieren, wenn stream nicht leer ist.
                Dim infoBytesJustRead As String = ""
                Try
                    If reader.BaseStream.ReadByte() <> -1 Then
                        infoBytesJustRead = "more data av."
                    Else
                        infoBytesJustRead = "eof"
                    End If
                Catch e2 As Exception
                    infoBytesJustRead = "eof: " & e2.Message
                End Try
                Me.Portal.Trace.Log("streaminfo: " & infoBytesJustRead, Me)
                Exit Sub
            Catch ex As Exception
                Me.Portal.Trace.BW2Trace(ex, Me)
                Me.Portal.Trace.Log("Last ServerEvent: " & lastServerEventID & ", length=" & length, Me)
                Exit Sub
            End Try

            Me.Portal.LastServerEventID = lastServerEventID
            Me.Portal.InvokeServerEvents(tab)
        End Sub

        ''' <summary>
        ''' 360000 is seventy-two times the login's 5000.
        ''' </summary>
        Protected Overrides Function [Timeout]() As Integer
            Return 360000
        End Function

    End Class

End Namespace
