' Looks up captions for translation keys in the portal's translation cache, returning the key
' itself when no translation exists.
Imports System.Collections.Concurrent
Imports Nortavex

Namespace Tools
Public Class TranslationService
    Implements ITranslationService

    Private ReadOnly portal As Portal

    Public Sub New(ByVal portal As Portal)
        Me.portal = portal
    End Sub

    Public Function GetTranslationByKey(ByVal key As String) As String Implements ITranslationService.GetTranslationByKey
        ' Uses the current user's language number.
        Return GetTranslationByKey(key, portal.User.CurrentLanguageNumber)
    End Function

    Public Function GetTranslationByKey(ByVal key As String, ByVal languageNumber As Integer) As String Implements ITranslationService.GetTranslationByKey
        ' Null or empty keys come back unchanged. A miss, shown by NO_TRANSLATION_FOUND or
        ' Nothing, also yields the key, so a non-empty key never gives Nothing.
        If String.IsNullOrEmpty(key) Then Return key
        Dim result As String = portal.m_TranslationCache.GetFieldCurrentCaption(key, Nothing)
        If result = TranslationCache.NO_TRANSLATION_FOUND Then
            result = key
        ElseIf result Is Nothing Then
            result = key
        End If
        Return result
    End Function


End Class
End Namespace 'OblaTec.BW2Browser.Tools
