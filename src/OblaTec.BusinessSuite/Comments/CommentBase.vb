' Comment items record their author on creation, need a parent item before saving, and follow the
' same recycle-bin and security rules as wiki entries. An interactive delete flags the
' terpComments row instead of removing it, RestoreFromRecycleBin clears the flags, and the actions
' menu then offers only restore. A security dimension change is checked against the parent comment
' through ItemWikiBase.IsSecurityAllowed. Reply saves the current comment and opens a new comment
' of the same object type, linked to this comment and to the same item.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Constants
Namespace Comments
Public Class CommentBase
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Only a new comment (ID 0) gets the current user as author, so opening an existing
        ' comment keeps its stored author.
        If Me.ID = 0 Then
            Me.Properties("Comment_User_ID").Value = Me.Portal.User.ID
        End If
    End Sub

    ''' <summary>
    ''' Uses the same soft-delete flow as ItemWikiBase.OnDeleteItem, but on terpComments and with
    ''' its own object group. The row's flag, date and user columns are set instead of deleting it.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete Then
            If DeleteInfo.Portal.Application.Interactive AndAlso Not DeleteInfo.IsForceDelete(ItemID) AndAlso Not CBool(DeleteInfo.Portal.GetSQLValue("SELECT Comment_RecycleBin FROM terpComments WHERE Comment_ID=" & ItemID)) Then
                If BOI.IsInGroup("480aa4ef-374e-4665-854a-57c41f2b23a1") Then
                    Dim strValues As String
                    DeleteInfo.CustomItem("RecyleBin." & ItemID) = True
                    DeleteInfo.DeleteLater(ItemID, BOI.ID)

                    strValues = "UPDATE terpComments SET Comment_RecycleBin=1,Comment_RecycleBinDate=getdate(),Comment_RecycleBin_User_ID=" & BOI.Portal.User.ID & " WHERE Comment_ID=" & ItemID
                    DeleteInfo.AdditionalDBScript.AddSQL(strValues)
                    DeleteInfo.AdditionalDBScript.AddWriteMutation(ItemID, BOI.ID)
                    BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, BW2Global.ServerEventEnum.DeleteEvent, ItemID, BOI.ID, BOI.Portal.User.ID, Int64.MaxValue, "", "")
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        ' After the base class has run, a comment with no item to belong to is refused by throwing
        ' a localizable error.
        If Me.Properties("Comment_Item_ID").ValueAsInt64 = 0 Then
            Throw New Nortavex.LocalizableException("ParentIDIsMissingError")
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' Both parent links are passed to DisplayInformationBar; any error is logged so that
        ' layout continues.
        Try
            DisplayInformationBar(Me.Properties("Comment_Parent_Comment_ID").Value, 0)
            DisplayInformationBar(Me.Properties("Comment_Item_ID").Value, 0)
        Catch ex As Exception
            Me.Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        Select Case sender.Name
            Case "Comment_Security_Dimension_ID"
                If Me.SuppressSubRequests Then
                    Return
                End If
                ' There is no inherited baseline here: with no parent comment the check runs
                ' against dimension ID 0.
                Dim CurrentSecurityID As Int64 = 0
                Dim ParentItemID As Int64 = Me.Properties("Comment_Parent_Comment_ID").Value
                If ParentItemID Then
                    CurrentSecurityID = Me.Portal.GetSQLValue("SELECT Comment_Security_Dimension_ID FROM terpComments WHERE Comment_ID=" & ParentItemID)
                End If
                If Not CRM.Wiki.ItemWikiBase.IsSecurityAllowed(Me.Portal, CurrentSecurityID, NewValue) Then
                    cancel = True
                    Try
                        sender.FindControl.BalloonBox(Me.GetCaptionByKey("ValidationRule_Hierarchy_Security_Dimension_ID"), "BW2", "msgbox4", Nothing, Nothing)
                    Catch
                    End Try
                End If
        End Select
        If Not cancel Then
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
        End If
    End Sub

    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As BW2Browser.BusinessObjects.SharedActions, ByVal ItemID As Int64, ByVal boi As BusinessObjectInfo)

        ' As in the wiki entry, restore becomes the only action whenever it is present.
        If sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin") IsNot Nothing Then
            Dim Item As BW2Browser.Tools.MenuItem = sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin")
            For Each m In sharedactions.MenuItem.GetChildren
                If m IsNot Item Then
                    m.Remove()
                End If
            Next
        End If
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub RestoreFromRecycleBin()
        Me.Silent = True
        Me.Properties("Comment_RecycleBin").Value = False
        Me.Properties("Comment_RecycleBinDate").Value = Nothing
        Me.Properties("Comment_RecycleBin_User_ID").Value = Nothing
    End Sub

    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Overridable Sub Reply()
        Me.Save()
        Dim ReplyItem As BusinessItem = Me.CreateItem(Me.BusinessObject.GUID, False)
        ReplyItem.Properties("Comment_Parent_Comment_ID").Value = Me.ID
        ReplyItem.Properties("Comment_Item_ID").Value = Me.Properties("Comment_Item_ID").Value
        ReplyItem.Show()
    End Sub

End Class
End Namespace
