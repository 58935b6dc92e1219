Namespace Global.OblaTec.BW2Global
Public Module BW2GlobalModule

    ''' <summary>
    ''' A text as a SQL string literal: in single quotes, with quotes inside doubled; NULL for
    ''' Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function CDBStr(ByVal s As String) As String
        If s Is Nothing Then Return "NULL"
        Return "'" & Replace(s, "'", "''") & "'"
    End Function
End Module
End Namespace
