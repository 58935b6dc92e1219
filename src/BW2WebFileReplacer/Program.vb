''' <summary>
''' Puts new files in place of old ones. The PelriVex server writes each new file beside the one
''' it replaces (its name and "_new") and a list of pairs of lines, the new file and then the file
''' it replaces, and starts this program with the list's path. Each new file is moved onto its
''' target. The exit code is 0 when all are moved; -1, with the reason on standard error, when the
''' list can't be read or a move fails (the moves stop there).
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Dim pair As String = ""
        Try
            If args.Length <> 1 Then Throw New ArgumentException("Usage: BW2WebFileReplacer.exe <list of file pairs>")
            Dim lines() As String = File.ReadAllLines(args(0))
            For i As Integer = 0 To lines.Length - 2 Step 2
                pair = lines(i) & " -> " & lines(i + 1) & ": "
                If File.Exists(lines(i + 1)) Then
                    File.Replace(lines(i), lines(i + 1), Nothing)
                Else
                    File.Move(lines(i), lines(i + 1))
                End If
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(pair & ex.Message)
            Return -1
        End Try
    End Function
End Module
