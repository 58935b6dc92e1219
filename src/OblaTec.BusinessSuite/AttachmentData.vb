''' <summary>
''' Pairs a file name with its raw bytes so both can be passed around as one value.
''' </summary>
Public Class AttachmentData

    Public FileName As String
    Public FileData() As Byte

    Public Sub New(ByVal newFileName As String, ByVal newFileData() As Byte)
        Me.FileName = newFileName
        Me.FileData = newFileData

    End Sub


End Class
