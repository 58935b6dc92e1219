' An email signature item that handles its EmailSignature_Html property in the same way as the
' layout item. PropertyNeedsData is raised before the save check and again before saving, giving
' handlers the chance to write the current HTML. Images must stay inline, since none are exposed
' as embedded and setting them throws.
Imports OblaTec.BW2Browser.BusinessObjects

Public Class EmailSignature : Inherits BusinessSuiteBase : Implements IRichContentItem

    Public Sub New()
        MyBase.New()
    End Sub

    Public Event PropertyNeedsData(ByVal sender As Object, ByVal e As RichContentEventArgs) Implements IRichContentItem.PropertyNeedsData

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)

        OnPropertyNeedsData("EmailSignature_Html")
    End Sub


    Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
        ' Raised ahead of the base check so that the check sees the current HTML.
        OnPropertyNeedsData("EmailSignature_Html")

        MyBase.OnCheckForSave(DontSave, Cancel)
    End Sub

    Protected Sub OnPropertyNeedsData(propertyName As String)
        RaiseEvent PropertyNeedsData(Me, New RichContentEventArgs(propertyName))
    End Sub

    Public Function GetEmbeddedImages(propertyName As String) As System.Collections.Generic.Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
        Return Nothing
    End Function

    Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
        Return False
    End Function

    Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
        Return True
    End Function

    ''' <summary>
    ''' Always throws; callers must keep images inline, as RequiresInlineImages reports.
    ''' </summary>
    Public Sub SetEmbeddedImages(propertyName As String, images As System.Collections.Generic.Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
        Throw New NotImplementedException("Email account requires all images to be embedded")
    End Sub
End Class
