Namespace Global.OblaTec.BW2Global
''' <summary>
''' File system helpers.
''' </summary>
Public NotInheritable Class FileTools

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Makes sure the folder exists: with IsFileName the folder the file goes into, otherwise the
    ''' path itself. Missing folders are created, with their parents.
    ''' </summary>
    Public Shared Sub AssertPathExists(ByVal Path As String, Optional ByVal IsFileName As Boolean = False)
        If String.IsNullOrEmpty(Path) Then Return
        Dim folder As String = If(IsFileName, IO.Path.GetDirectoryName(Path), Path)
        If Not String.IsNullOrEmpty(folder) AndAlso Not IO.Directory.Exists(folder) Then
            IO.Directory.CreateDirectory(folder)
        End If
    End Sub
End Class
End Namespace
