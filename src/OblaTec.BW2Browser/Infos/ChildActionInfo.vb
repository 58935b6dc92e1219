' Plain holder for a child action's key, caption key and picture key.
Namespace Infos
    Public Class ChildActionInfo
        Public Property Key As String
        Public Property CaptionKey As String
        Public Property PictureKey As String
    End Class

End Namespace
