Imports System.Globalization

Public Class PortalFindsTests

    ''' <summary>
    ''' A user whose system language has number 6 (Portuguese) and no culture code of its own gets a
    ''' Portuguese culture, not the invariant one.
    ''' </summary>
    <Fact>
    Public Sub TryGetUserCulture_LanguageNumber6GivesPortuguese()
        Dim p = LoggedInPortal.Begin()
        Const languageGuid As String = "b7e5a0c2-0084-4e11-9d1f-000000008401"
        LoggedInPortal.Registry("8282724a-202c-46f2-a004-e62514a93dee", languageGuid)
        LoggedInPortal.Known(languageGuid, 8401L)
        LoggedInPortal.Cached("b7e5a0c2-0084-4e11-9d1f-000000018401", 18401, 8401, languageGuid, "Translation_Code", "6", "Translation_CustomVarchar01", "")
        Assert.Equal("pt", p.TryGetUserCulture(p.User.ID).TwoLetterISOLanguageName)
    End Sub

End Class
