' Gives LocalizableMessage the portal's lookups for record text, field captions and cultures, with
' the current user's language as the default. That language is read once, when the translator is
' built. Each resolver takes a direct path when the requested language is that default or 0. When
' a lookup fails, it falls back to a language-specific lookup or returns the input unchanged. The
' shared Translate helpers build a translator for Portal.CurrentInstance and return Nothing for a
' Nothing message.
Imports Nortavex

Public Class LocalizableMessageTranslator
    Implements LocalizableMessage.ITranslator

    Private m_Portal As Portal
    Private m_UserLanguageNumber As Integer

    Public Sub New(ByVal portal As Portal)
        Me.m_Portal = portal
        ' If the portal has no user or reading the language fails, 0 is used, which the resolvers
        ' treat like the default language.
        Try
            Me.m_UserLanguageNumber = Me.m_Portal.User.CurrentLanguageNumber
        Catch
            Me.m_UserLanguageNumber = 0
        End Try
    End Sub

    Public ReadOnly Property DefaultLanguageNumber() As Integer Implements LocalizableMessage.ITranslator.DefaultLanguageNumber
        Get
            Return m_UserLanguageNumber
        End Get
    End Property

    Public Function ResolveId(ByVal id As Long, ByVal format As String, ByVal languageNumber As Integer) As String Implements LocalizableMessage.ITranslator.ResolveId
        ' Language 0 or the user's own language uses the cache's default text; if that throws, the
        ' language-specific lookup below is tried next.
        If Me.m_UserLanguageNumber = languageNumber OrElse languageNumber = 0 Then
            Try
                Return Me.m_Portal.Cache.GetItemText(id, format)
            Catch
            End Try
        End If
        Try
            Return Me.m_Portal.Cache.GetItemText(languageNumber, id, format)
        Catch
            ' As a last resort the numeric ID itself is returned, so 42 gives the text 42.
            Return id.ToString
        End Try

    End Function

    Public Function ResolveTranslation(ByVal value As String, ByVal languageNumber As Integer) As String Implements LocalizableMessage.ITranslator.ResolveTranslation
        If Not Me.m_Portal.Translation.ContainsTranslation(value) Then
            Return value
        ElseIf Me.m_UserLanguageNumber = languageNumber OrElse languageNumber = 0 Then
            Return Me.m_Portal.Translation.GetFieldCurrentCaption(value)
        Else
            Try
                ' The language number is passed as two digits, so 7 becomes 07.
                Return Me.m_Portal.Translation.GetFieldCaption(value, languageNumber.ToString("00"), "")
            Catch
                Return value
            End Try
        End If
    End Function

    Public Shared Function Translate(ByVal message As LocalizableMessage) As String
        If message Is Nothing Then Return Nothing
        Return message.GetTranslatedMessage(New LocalizableMessageTranslator(Portal.CurrentInstance))
    End Function

    Public Shared Function Translate(ByVal message As LocalizableMessage, ByVal languageNumber As Integer) As String
        If message Is Nothing Then Return Nothing
        Return message.GetTranslatedMessage(New LocalizableMessageTranslator(Portal.CurrentInstance), languageNumber)
    End Function

    Public Function GetFormatProvider(ByVal languageNumber As Integer) As System.IFormatProvider Implements LocalizableMessage.ITranslator.GetFormatProvider
        Return Me.m_Portal.GetLanguageCulture(languageNumber)
    End Function
End Class
