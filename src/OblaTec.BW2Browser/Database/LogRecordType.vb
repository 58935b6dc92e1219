Namespace Database

    ''' <summary>
    ''' The type written to ServerLog_Type for log lines a client stores in the server log
    ''' (tpelriVexLog). The numbers are the server's ServerLogType values for client entries.
    ''' </summary>
    Public Enum LogRecordType As Short
        [Error] = 20
        CommonEvent = 6
    End Enum

End Namespace
