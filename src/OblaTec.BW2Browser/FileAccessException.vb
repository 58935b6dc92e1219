''' <summary>
''' A file the program needs cannot be found or read. The message is a dictionary key (for
''' example "BW2FileNotFound").
''' </summary>
Public Class FileAccessException
    Inherits BW2Global.BW2Exception

    Public Sub New(ByVal messageKey As String)
        MyBase.New(messageKey)
    End Sub

    Public Sub New(ByVal messageKey As String, ByVal inner As Exception)
        MyBase.New(messageKey, inner)
    End Sub
End Class
