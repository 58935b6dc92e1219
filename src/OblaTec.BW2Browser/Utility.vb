''' <summary>
''' Small shared value types.
''' </summary>
Public NotInheritable Class Utility
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A Boolean that may also be unset (inherited). Stored as an integer.
    ''' </summary>
    Public Enum Triboolean As Integer
        [False] = 0
        [True] = 1
        Null = 2
    End Enum
End Class
