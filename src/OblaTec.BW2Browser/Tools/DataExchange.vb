' Streams data into one row of terpDataExchange in chunks of bufferSize bytes: the first chunk
' inserts a row with the key and text and reads back its identity, and each later chunk is
' appended to that row's data column. When a notification destination is given, one update event
' carrying the key is posted once the whole stream is stored, either together with the final short
' chunk or, when the last chunk filled the buffer exactly, by a separate script after the stream
' ends.
Imports System.IO
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global


Namespace Tools
    Public Class DataExchange
        Public Shared Sub PutData(ByVal p As Portal, ByVal data As Stream, ByVal bufferSize As Integer, ByVal key As String, ByVal text As String, ByVal notificationDestinationId As Long)
            Dim Buffer() As Byte = Nothing
            'key may appear more than once so it is not set 'unique'
            ReDim Buffer(bufferSize - 1)
            Dim ObjId As Long = 0
            Dim n As Integer = 0
            Dim r As Integer = 0
            Do
                n = 0
                Do
                    ' The inner loop keeps reading until the buffer is full or Read returns 0, so
                    ' a chunk shorter than the buffer only occurs at the end of the stream.
                    r = data.Read(Buffer, n, Buffer.Length - n)
                    n += r
                Loop While r > 0 AndAlso n < Buffer.Length
                If n = 0 Then
                    'notify about end of stream
                    'no exact end of stream marker
                    'if buffer was full -> notify with empty buffer
                    'only was full when at least one data-line chunk sent
                    If notificationDestinationId <> 0 AndAlso ObjId <> 0 AndAlso Buffer.Length = bufferSize Then
                        Using s As DBScript = p.CreateDBScript()
                            s.AutomaticCacheUpdate = False
                            p.PostServerEventEx(s, ServerEventEnum.UpdateEvent, Nothing, Nothing, Long.MaxValue, notificationDestinationId, "", key)
                            s.Execute()
                        End Using
                    End If
                    Exit Do
                End If
                If n < Buffer.Length Then
                    ' Shrinking limits the stored data to the bytes actually read, and lets the
                    ' end-of-stream check see that the event was already sent.
                    ReDim Preserve Buffer(n - 1)
                End If
                Using s As DBScript = p.CreateDBScript()
                    s.AutomaticCacheUpdate = False
                    If ObjId = 0 Then
                        'insert
                        s.AddSQL("INSERT INTO terpDataExchange (DataExchange_Key, DataExchange_Text, DataExchange_Data) VALUES (@1, @2, @3)", key, text, Buffer)
                        ' The new row's identity is selected in the same script and becomes ObjId,
                        ' which switches all later chunks to the append branch.
                        s.AddSelect("DataExchange", p.DBHelper.SelectLastIdentity("terpDataExchange", "DataExchange_ID", ""))
                        If notificationDestinationId <> 0 AndAlso Buffer.Length < bufferSize Then
                            ' The event is added to the same script before Execute, so a stream
                            ' that fits in one chunk is inserted and announced together.
                            p.PostServerEventEx(s, ServerEventEnum.UpdateEvent, Nothing, Nothing, Long.MaxValue, notificationDestinationId, "", key)
                        End If

                        ObjId = CLng(s.Execute.GetTable("DataExchange").GetValue(0, 0))
                    Else
                        ' With a NULL offset, the SQL Server .WRITE clause appends the chunk to
                        ' the end of the existing value.
                        s.AddSQL("UPDATE terpDataExchange SET DataExchange_Data.Write(@1, NULL, 0) WHERE DataExchange_ID = @2", Buffer, ObjId)
                        If notificationDestinationId <> 0 AndAlso Buffer.Length < bufferSize Then
                            p.PostServerEventEx(s, ServerEventEnum.UpdateEvent, Nothing, Nothing, Long.MaxValue, notificationDestinationId, "", key)
                        End If
                        s.Execute()
                    End If
                End Using
            Loop
        End Sub
    End Class
End Namespace
