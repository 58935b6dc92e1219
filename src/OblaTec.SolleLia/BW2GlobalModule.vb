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

    ''' <summary>
    ''' Any other value (a number from C#, say) as the SQL string literal of its text. Taking
    ''' Object leaves Visual Basic calls on the text overload as they were, and unambiguous.
    ''' </summary>
    Public Function CDBStr(ByVal value As Object) As String
        Return CDBStr(CStr(value))
    End Function
End Module
End Namespace
