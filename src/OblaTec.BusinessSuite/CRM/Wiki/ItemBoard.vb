' Lets a board post open a reply: a new item of the same business object, linked as its child and
' sharing its item and security dimension.
Option Explicit On
Option Strict On

#Region "Imports"

Imports OblaTec.BW2Browser.BusinessObjects

#End Region

Namespace CRM.Wiki
Public Class ItemBoard
    Inherits ItemWikiBase

    <CallableAction(CallableActionMode.OpenReadOnly)> _
    Public Overridable Sub Reply()
        ' Saving first ensures this post has an ID before it is used as the reply's parent.
        Save()
        Dim replyItem As BusinessItem = CreateItem(BusinessObject.GUID, False)
        replyItem.Properties("ItemWiki_Parent_ItemWiki_ID").Value = ID
        replyItem.Properties("ItemWiki_Item_ID").Value = Properties("ItemWiki_Item_ID").Value
        replyItem.Properties("ItemWiki_Security_Dimension_ID").Value = Properties("ItemWiki_Security_Dimension_ID").Value
        replyItem.Show()
    End Sub

End Class
End Namespace
