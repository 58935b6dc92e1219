' Immutable result that pairs an ApplyCustomizationStatus with a message, both set in the
' constructor, and renders them as "Status: Message".
Namespace SystemSolution
Public Class ApplyCustomizationResult
    Sub New(status As ApplyCustomizationStatus, message As String)
        _Status = status
        _Message = message
    End Sub

    Public ReadOnly Property Status As ApplyCustomizationStatus

    Public ReadOnly Property Message As String

    Public Overrides Function ToString() As String
        Return $"{Status}: {Message}"
    End Function
End Class
End Namespace
