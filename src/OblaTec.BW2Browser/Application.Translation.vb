Partial Public Class Application

    ''' <summary>
    ''' The text translated through the portal's dictionary (the text itself when the dictionary
    ''' has no entry for it), with {0}, {1}... replaced by args. component is the caller, for
    ''' tracing.
    ''' </summary>
    Public Function GetTranslation(ByVal text As String, ByVal component As Object, ByVal ParamArray args() As Object) As String
        Dim translated As String = text
        Try
            If Portal IsNot Nothing AndAlso Portal.Translation IsNot Nothing Then
                translated = Portal.Translation.GetFieldCurrentCaptionOrKey(text)
            End If
        Catch ex As Exception
            translated = text
        End Try
        If String.IsNullOrEmpty(translated) Then translated = text
        If args Is Nothing OrElse args.Length = 0 Then Return translated
        Try
            Return String.Format(Globalization.CultureInfo.CurrentCulture, translated, args)
        Catch ex As FormatException
            Return translated
        End Try
    End Function

End Class
