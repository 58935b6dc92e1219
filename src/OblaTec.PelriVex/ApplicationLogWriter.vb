Imports OblaTec.BW2Global

''' <summary>
''' Hands a request's log lines on to the application log.
''' </summary>
Public Class ApplicationLogWriter
    Implements LogWriter

    Public Sub log(ByVal s As String) Implements LogWriter.log
        BW2Global.Application.log(s)
    End Sub

    Public Sub logError(ByVal s As String) Implements LogWriter.logError
        BW2Global.Application.logError(s)
    End Sub
End Class
