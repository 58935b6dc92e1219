' Declares the blog variant of the wiki item, adding no behaviour of its own.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace CRM.Wiki
Public Class ItemBlog
    Inherits ItemWikiBase

End Class
End Namespace
