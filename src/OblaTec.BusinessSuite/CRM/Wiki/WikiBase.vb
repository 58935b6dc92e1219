' Two business-item classes: ItemWikiBase handles an entry's security dimension, its recycle-bin
' soft delete and per-user ratings, and WikiBase switches its form between a configuration layout
' and a view layout. On creation ItemWikiBase caches the security dimension of its nearest
' non-folder parent in a field. OnPropertyValidate uses that field as the baseline when the entry
' has no parent entry. An interactive delete is turned into an UPDATE that flags the row as
' recycled, and RestoreFromRecycleBin clears the same columns. Ratings are separate rating items,
' found by user, entry and rating object type.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Constants

Namespace CRM.Wiki
Public Class ItemWikiBase
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Security dimension ID read from the parent in OnCreate. It stays 0 when the parent is not in
    ''' the checked group, and it is the validation baseline when no parent entry is set.
    ''' </summary>
    Private m_ParentSecurityID As Int64 = 0%

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' A folder parent is skipped by going to the grandparent, so only one level of folders is
        ' stepped over.
        Dim parentItem As BusinessItem = Me.Parent
        If parentItem.BusinessObject.Type = BusinessObjectInfo.ObjectType.Folder Then
            parentItem = Me.Parent.Parent
        End If
        ' Only parents in this fixed object group supply Wiki_Security_Dimension_ID; for any other
        ' parent the field keeps 0.
        If parentItem.BusinessObject.IsInGroup("7956890a-8adf-477c-b7da-7a7e7bbf1308") Then
            m_ParentSecurityID = parentItem.Properties("Wiki_Security_Dimension_ID").Value
            ' Only a new, unsaved item (ID 0) gets the parent's dimension as its default, so
            ' reopening an existing entry keeps its stored value.
            If Me.ID = 0 Then
                Me.Properties("ItemWiki_Security_Dimension_ID").Value = m_ParentSecurityID
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns an ordinary interactive delete into a soft delete that flags the row instead of
    ''' removing it. Unchecked, hard and forced deletes, non-interactive sessions, rows already
    ''' flagged and object types outside the group are not intercepted here.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ByVal ItemID As Int64, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)
        If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete Then
            If DeleteInfo.Portal.Application.Interactive AndAlso Not DeleteInfo.IsForceDelete(ItemID) AndAlso Not CBool(DeleteInfo.Portal.GetSQLValue("SELECT ItemWiki_RecycleBin FROM terpItemsWikis WHERE ItemWiki_ID=" & ItemID)) Then
                If BOI.IsInGroup("404c4e43-b503-433c-abd4-66563a82a79f") Then
                    Dim strValues As String
                    ' The key "RecyleBin." plus the item ID marks the item in the shared
                    ' DeleteInfo; CommentBase uses the same key prefix.
                    DeleteInfo.CustomItem("RecyleBin." & ItemID) = True
                    DeleteInfo.DeleteLater(ItemID, BOI.ID)

                    ' The flag, the server time from getdate() and the deleting user are written
                    ' in one statement, and RestoreFromRecycleBin resets these same three columns.
                    strValues = "UPDATE terpItemsWikis SET ItemWiki_RecycleBin=1,ItemWiki_RecycleBinDate=getdate(),ItemWiki_RecycleBin_User_ID=" & BOI.Portal.User.ID & " WHERE ItemWiki_ID=" & ItemID
                    ' The UPDATE and a write mutation for the item are queued on DeleteInfo's
                    ' script, and a delete server event is then posted with that script.
                    DeleteInfo.AdditionalDBScript.AddSQL(strValues)
                    DeleteInfo.AdditionalDBScript.AddWriteMutation(ItemID, BOI.ID)
                    BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, BW2Global.ServerEventEnum.DeleteEvent, ItemID, BOI.ID, BOI.Portal.User.ID, Int64.MaxValue, "", "")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels a security dimension change that IsSecurityAllowed rejects. The comparison is
    ''' against the parent entry's stored dimension, or against the value cached in OnCreate when no
    ''' parent entry is set.
    ''' </summary>
    Protected Overrides Sub OnPropertyValidate(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        Select Case sender.Name
            Case "ItemWiki_Security_Dimension_ID"
                ' The early Return skips both this check and the base validation below.
                If Me.SuppressSubRequests Then
                    Return
                End If
                Dim CurrentSecurityID As Int64 = m_ParentSecurityID
                Dim ParentItemID As Int64 = Me.Properties("ItemWiki_Parent_ItemWiki_ID").Value
                ' A nonzero parent entry ID converts to True, and that entry's dimension then
                ' replaces the cached baseline.
                If ParentItemID Then
                    CurrentSecurityID = Me.Portal.GetSQLValue("SELECT ItemWiki_Security_Dimension_ID FROM terpItemsWikis WHERE ItemWiki_ID=" & ParentItemID)
                End If
                If Not IsSecurityAllowed(Me.Portal, CurrentSecurityID, NewValue) Then
                    cancel = True
                    ' The balloon is only feedback; any failure while showing it is swallowed, so
                    ' the cancel still stands.
                    Try
                        sender.FindControl.BalloonBox(Me.GetCaptionByKey("ValidationRule_Hierarchy_Security_Dimension_ID"), "BW2", "msgbox4", Nothing, Nothing)
                    Catch
                    End Try
                End If
        End Select
        ' Base validation runs only when this check did not cancel.
        If Not cancel Then
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
        End If
    End Sub

    ''' <summary>
    ''' When the actions menu contains RestoreFromRecycleBin, every other child entry is removed so
    ''' that restore is the only action; otherwise the menu is left unchanged.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As BW2Browser.BusinessObjects.SharedActions, ByVal ItemID As Int64, ByVal boi As BusinessObjectInfo)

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
        ' Silent is set first, then the three recycle-bin columns written by OnDeleteItem are
        ' reset.
        Me.Silent = True
        Me.Properties("ItemWiki_RecycleBin").Value = False
        Me.Properties("ItemWiki_RecycleBinDate").Value = Nothing
        Me.Properties("ItemWiki_RecycleBin_User_ID").Value = Nothing
    End Sub

    ''' <summary>
    ''' Checks the current dimension's GUID against two fixed cases. Under the first, the new value
    ''' must be that same dimension; for example, a new ID that differs returns False. Under the
    ''' second, one specific other dimension is refused. A current dimension matching neither case
    ''' allows any new value.
    ''' </summary>
    Public Shared Function IsSecurityAllowed(ByVal Portal As Portal, ByVal CurrentSecurityID As Int64, ByVal NewSecurityID As Int64) As Boolean
        Select Case Portal.GetItemGUIDbyID(CurrentSecurityID)
            Case "61f493a0-c1c7-483b-9145-d318db2b8490"
                If NewSecurityID <> Portal.GetItemIDbyGUID("61f493a0-c1c7-483b-9145-d318db2b8490") Then
                    Return False
                End If
            Case "96449fd5-39b5-4d04-8316-a0a385f1e142"
                If NewSecurityID = Portal.GetItemIDbyGUID("9a4bab47-43d4-44db-b273-55e1adcac682") Then
                    Return False
                End If
        End Select
        Return True
    End Function

    <CallableAction(CallableActionMode.None)>
    Public Sub RateHigher()
        RateItem(1)
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub RateLower()
        RateItem(-1)
    End Sub

    <CallableAction(CallableActionMode.None)>
    Public Sub DeleteMyRating()
        ' A RatingID of 0 converts to False, so nothing happens when the user has no rating.
        ' Otherwise the rating item is deleted unchecked in its own committed transaction.
        Dim RatingID As Int64 = GetMyRatingID()
        If RatingID Then
            Dim Script As Database.DBScript = Me.Portal.CreateDBScript
            Script.AddBeginTransaction()
            Script.AddCommitAllTransactionsOnExecute()
            Script.AddDeleteItemUnchecked(RatingID, Me.Portal.GetItemBOID(RatingID))
            Script.Execute()
        End If
    End Sub

    ''' <summary>
    ''' Creates the user's rating item on first use or reopens the existing one, then stores
    ''' RatingRatio as its points and saves. Errors are logged rather than raised, and the Finally
    ''' block closes the item even after SaveAndClose.
    ''' </summary>
    Private Sub RateItem(ByVal RatingRatio As Int32)
        Dim cItem As BusinessItem = Nothing
        Try
            Dim RatingID As Int64 = GetMyRatingID()
            If RatingID = 0 Then
                ' A new rating item is linked to this entry and the current user, the two keys
                ' GetMyRatingID filters on.
                cItem = Me.CreateItem("66df3b4b-3f06-4996-aa4a-eff4d657278b", False)
                cItem.Properties("ItemRating_Item_ID").ManagedValue = Me.ID
                cItem.Properties("ItemRating_User_ID").ManagedValue = Me.Portal.User.ID
            Else
                cItem = Me.OpenItem(RatingID, BusinessItem.OpenStyle.Normal, Nothing)
            End If
            cItem.Properties("ItemRating_Points").ManagedValue = RatingRatio
            cItem.SaveAndClose()
        Catch ex As Exception
            Me.Portal.Trace.Log(ex, Me)
        Finally
            If cItem IsNot Nothing Then
                cItem.Close()
                cItem = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Finds the current user's rating for this entry, restricted to the rating object type.
    ''' RateItem reuses the item this returns, so through these methods each user keeps one rating
    ''' per entry.
    ''' </summary>
    Private Function GetMyRatingID() As Int64
        Return Me.GetSQLValue("SELECT ItemRating_ID FROM terpItemsRatings WHERE ItemRating_User_ID=" & Me.Portal.User.ID & " AND ItemRating_Item_ID=" & Me.ID & " AND ItemRating_BOID=" & Me.Portal.GetItemIDbyGUID("66df3b4b-3f06-4996-aa4a-eff4d657278b"))
    End Function

End Class

''' <summary>
''' Picks the layout from the parent: under the fixed configuration-view object it shows the
''' configuration containers and the toolbar; under any other parent it shows only the view
''' container.
''' </summary>
Public Class WikiBase
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Set once in OnCreate and read by both OnLayout and OnSyncUIState.
    ''' </summary>
    Private m_ParentIsConfigView As Boolean = False

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        If Me.Parent.BusinessObject.GUID = "8c0fd58d-4611-48be-8263-a4b6ba690cba" Then
            m_ParentIsConfigView = True
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Dim SecurityActive As Boolean = Me.Properties("Wiki_ItemSecurityActive").Value
        Me.Host.Container("ContainerConfig").Visible = m_ParentIsConfigView
        ' The security container needs both the configuration view and Wiki_ItemSecurityActive; in
        ' view mode it is hidden whatever the checkbox says.
        Me.Host.Container("ContainerConfigSecurity").Visible = If(m_ParentIsConfigView, SecurityActive, False)
        Me.Host.Container("ContainerView").Visible = Not m_ParentIsConfigView
        Me.Host.ToolBar.Visible = m_ParentIsConfigView
    End Sub

    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)
        ' Keeps the security container in step when Wiki_ItemSecurityActive changes after layout.
        ' This applies only in the configuration view, and a null reason is ignored.
        If m_ParentIsConfigView AndAlso reason IsNot Nothing AndAlso reason.Name = "Wiki_ItemSecurityActive" Then
            Me.Host.Container("ContainerConfigSecurity").Visible = CBool(reason.Value)
        End If
    End Sub

End Class

End Namespace
