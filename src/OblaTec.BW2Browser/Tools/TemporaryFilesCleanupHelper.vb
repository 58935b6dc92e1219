Imports System.IO
Imports OblaTec.BW2Browser.Tools

Namespace Tools
    ''' <summary>Provides temporary files clean up routines.</summary>
Public Class TemporaryFilesCleanupHelper

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>Cleans up all the files in the specified folder that have not been accessed within the specified <paramref name="retentionTime">time span</paramref>.</summary>
    ''' <param name="tempDirPath">The path to a folder to clean up.</param>
    ''' <param name="retentionTime">The retention time span.</param>
    ''' <exception cref="ArgumentException">The <paramref name="tempDirPath">folder</paramref> does not exist.</exception>
    ''' <remarks><para>This method will clean up all the files in the folder and <i>all subfolders</i> and remove empty subfolders.</para>
    ''' <para>Pay special attention to this when assigning <paramref name="tempDirPath">a temporary folder path</paramref> to this method
    ''' <em>and make sure you are not cleaning up your desktop or some other user's folder that contains important files like <c>%UserProfile%\Documents</c> folder.</em></para>
    ''' </remarks>
    Public Shared Sub CleanUpTempFiles(ByVal tempDirPath As String, ByVal retentionTime As TimeSpan, ByVal p As Portal)
        ' A missing root folder is the only failure that throws. Errors during the walk are logged
        ' and end the cleanup.
        Dim dir As New System.IO.DirectoryInfo(tempDirPath)

        If Not dir.Exists Then
            Throw New ArgumentException("Cannot clean up files in a nonexisting folder")
        End If

        Try
            ' For example, a 7-day retention run at noon deletes files last accessed before noon
            ' seven days earlier.
            Dim retentionDate As DateTime = DateTime.Now.Subtract(retentionTime)
            CleanUpTempFiles(dir, retentionDate, p)
        Catch ex As Exception
            p.Trace.Log("Failed to delete a clean up temporary folder: " & tempDirPath, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Works depth-first, so subfolders are cleaned before their own emptiness is checked. A tree
    ''' emptied from the bottom up is removed in one pass. The root folder itself is never deleted,
    ''' and empty subfolders are removed regardless of their age.
    ''' </summary>
    Private Shared Sub CleanUpTempFiles(ByVal f As System.IO.DirectoryInfo, ByVal retentionDate As Date, ByVal p As Portal)
        ' An error while listing a folder is not caught here and ends the whole walk in the public
        ' overload.
        For Each d As DirectoryInfo In f.GetDirectories()
            CleanUpTempFiles(d, retentionDate, p)
            If d.GetFileSystemInfos().Length = 0 Then
                Try
                    ' The delete is non-recursive, so anything that appeared after the emptiness
                    ' check makes it throw, and that is only logged.
                    d.Delete(False)
                Catch ex As Exception
                    p.Trace.Log("Failed to delete a temporary folder: " & d.Name, Nothing)
                End Try
            End If
        Next

        For Each fi As FileInfo In f.GetFiles()
            If fi.LastAccessTime < retentionDate Then
                Try
                    ' FileInfo.Delete refuses read-only files, so the flag is cleared first.
                    If (fi.Attributes And FileAttributes.ReadOnly) <> 0 Then fi.Attributes = fi.Attributes And Not FileAttributes.ReadOnly
                    fi.Delete()
                Catch ex As Exception
                    p.Trace.Log("Failed to delete a temporary file: " & fi.Name, Nothing)
                End Try
            End If
        Next
    End Sub


End Class
End Namespace 'OblaTec.BW2Browser.Tools
