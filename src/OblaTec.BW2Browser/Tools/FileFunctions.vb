' Deletes files after clearing their attributes, and chooses dates by falling back from a new
' value to an old one and then to the current time, treating the 1601 sentinel and Nothing as
' unset.
Option Explicit On 
Option Strict On

Imports System.IO
Imports OblaTec.BW2Browser.Tools

Namespace Tools
Public Class FileFunctions

  ' DeleteFile
  ' Beschreibung :  Löscht eine Datei, wenn diese existiert
  ' Parameter    :   Name der zu löschenden Datei
  Public Shared Sub DeleteFile(ByVal FileName As String)
    If File.Exists(FileName) Then
      File.SetAttributes(FileName, FileAttributes.Normal)
      'prevent permission denied
      File.Delete(FileName)
    End If
  End Sub

  Public Shared Function ToCreationDate(ByVal dNew As DateTime, ByVal dOld As DateTime) As DateTime
    ' The sentinel is turned into Nothing so the checks below treat both alike.
    If dNew = #1/1/1601 1:00:00 AM# Then
      dNew = Nothing
    End If
    If dNew <> Nothing Then
      Return dNew
    ElseIf dOld <> Nothing Then
      Return dOld
    Else
      Return Now
    End If
  End Function

  Public Shared Function ToModificationDate(ByVal dNew As DateTime) As DateTime
    If dNew = #1/1/1601 1:00:00 AM# Then
      dNew = Nothing
    End If
    If dNew <> Nothing Then Return dNew Else Return Now
  End Function

End Class

End Namespace
