' Turns a format name into an ItemCacheFormat regardless of case. "picturename" and "picturekey"
' both give PictureKey, while null, empty or unknown names fall back to Medium.
Imports System.Globalization

Public Class ItemCacheFormatHelper
    Public Shared Function GetItemCacheFormat(format As String) As ItemCacheFormat
        If String.IsNullOrEmpty(format) Then
            Return ItemCacheFormat.Medium
        End If

        Select Case format.ToLower(CultureInfo.InvariantCulture)
            Case "picturename", "picturekey"
                Return ItemCacheFormat.PictureKey
            Case "short"
                Return ItemCacheFormat.Short
            Case "medium"
                Return ItemCacheFormat.Medium
            Case "long"
                Return ItemCacheFormat.Long
            Case Else
                Return ItemCacheFormat.Medium
        End Select
    End Function
End Class
