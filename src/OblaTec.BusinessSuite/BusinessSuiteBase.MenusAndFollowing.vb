' Adds toolbar actions, menu click handling and server event reactions to a business item. Follow
' and unfollow work as a pair: OnAddActionsToToolBar places them, the subscription cache sets
' their first state, and FollowStatusChange and UnfollowStatusChange create or delete a
' subscription item. Those two calls leave the menus as they are; the menus change when
' OnServerItemEventCreated or OnServerItemEventDeleted receives a matching subscription event.
' Document-link grids are refreshed from server create and delete events, and "Create:" menu keys
' browse for items and store additional relations in one DB script. GetIdentifierSqlWhere builds a
' SQL fragment that limits a browse to identifiers in groups shared by every business object
' involved.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Accounts.Search
Imports Nortavex.Business
Imports Nortavex.Business.Common.ItemFollowing
Imports Nortavex.ObjectModel

Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    ''' <summary>
    ''' Groups a table, an edit flag and a business item into one value; each field starts as
    ''' Nothing or False.
    ''' </summary>
    Class DocumentInfo
        Public Table As OblaTec.BW2Browser.Tools.Table = Nothing
        Public Edit As Boolean = False
        Public BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
    End Class

    ''' <summary>
    ''' Holds the parts of a postal address, with a separate PO box postal code and city, plus a
    ''' contact block flagged by HasContact; strings default to "" and IDs to 0, so unset parts
    ''' never read as Nothing.
    ''' </summary>
    Class MailingAddressInfo
        Public Salutation As String = ""
        Public Title As String = ""
        Public FirstName As String = ""
        Public MiddleName As String = ""
        Public LastName As String = ""
        Public AddressLine1 As String = ""
        Public AddressLine2 As String = ""
        Public Street As String = ""
        Public HouseNumber As String = ""
        Public POBox As String = ""
        Public PostalCode As String = ""
        Public City As String = ""
        Public CountryID As Long = 0
        Public LanguageID As Long = 0
        Public POBox_PostalCode As String = ""
        Public POBox_City As String = ""
        Public IsIndividualAccount As Boolean = False
        Public CompanySiteID As Long = 0

        Public HasContact As Boolean = False
        Public ContactSalutation As String = ""
        Public ContactTitle As String = ""
        Public ContactFirstName As String = ""
        Public ContactMiddleName As String = ""
        Public ContactLastName As String = ""
        Public ContactLanguageID As Long = 0
    End Class

    ''' <summary>
    ''' The base actions are added first; the follow pair is added only for a saved item (ID not 0)
    ''' whose business object the subscription builder provider supports, unfollow cell first, then
    ''' follow.
    ''' </summary>
    Protected Overrides Sub OnAddActionsToToolBar()
        MyBase.OnAddActionsToToolBar()

        'Add follow/unfollow actions for BusinessObject changes
        If ID = 0 OrElse
           Not ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)().BusinessObjectSupported(BusinessObject.ID) Then Exit Sub

        Dim subscribers As New List(Of Long)
        ' Each action gets its own cell so UpdateItemStatusUpdateSubscriptionMenuItems can hide
        ' the cell whose action is disabled without affecting the other.
        Dim cellIndex As Integer = Host.ToolBar.AddCell()
        Host.ToolBar.Add(Menus(UnfollowActionKey), False, cellIndex)
        Host.ToolBar.AddSeparator(cellIndex)

        cellIndex = Host.ToolBar.AddCell()
        Host.ToolBar.Add(Menus(FollowActionKey), False, cellIndex)
        Host.ToolBar.AddSeparator(cellIndex)

        Dim cache As IItemStatusSubscriptionCache = ContainerFactory.GetItem(Of IItemStatusSubscriptionCache)()
        ' The cached subscription state decides the first look: subscribed enables Unfollow,
        ' otherwise Follow.
        UpdateItemStatusUpdateSubscriptionMenuItems(cache.IsItemSubscribed(ID))
    End Sub
    ''' <summary>
    ''' A value set here takes precedence in GetCompanySecurityValidation; setting Nothing makes it
    ''' fall back to the factory again.
    ''' </summary>
    Public Sub SetCompanySecurityValidation(value As CompanySecurityValidation)
        m_CompanySecurityValidation = value
    End Sub
    ''' <summary>
    ''' While nothing is set, the factory is asked by owner on every call; its result is not stored.
    ''' </summary>
    Protected Function GetCompanySecurityValidation() As CompanySecurityValidation
        If m_CompanySecurityValidation IsNot Nothing Then Return m_CompanySecurityValidation
        Return CompanySecurityValidationFactory.GetValidationByOwner(Me)
    End Function

    ''' <summary>
    ''' Reacts only to the two business object GUIDs or the group in the condition. Each tree grid
    ''' that isn't ignoring refreshes, shows document links and has a DocumentLink_ID column is
    ''' searched for the deleted ID.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)
        If Host Is Nothing Then Exit Sub

        If boi.GUID = "f5ce0de0-7980-4e72-9316-c838aae2f5a0" OrElse
           boi.GUID = "53bf03eb-dd5b-4550-8297-8f9531c3a280" OrElse
           boi.IsInGroup("4c3bcf40-e1e2-4adb-9f74-0c0c2c14b067") Then 'documents

            For Each ctrl As Control In Host.GetControls()
                If TypeOf ctrl Is TreeGrid Then
                    Dim tgrid As TreeGrid = TryCast(ctrl, TreeGrid)
                    If Not tgrid.IgnoreRefresh AndAlso IsGridShowingDocumentsLinks(CType(ctrl, TreeGrid)) AndAlso tgrid.InnerTable.Columns.Exists("DocumentLink_ID") Then
                        ' A negative index means the deleted ID is not in that grid's
                        ' DocumentLink_ID column.
                        Dim rowindex As Integer = tgrid.InnerTable.GetBaseRowIndex(ItemID, "DocumentLink_ID")
                        If rowindex >= 0 Then
                            ' The row is invalidated by the value of the grid's own ID column in
                            ' that row, not by the link ID. Exit Sub leaves the whole handler, so
                            ' grids after the first match are not visited.
                            tgrid.InvalidateRow(tgrid.InnerTable.GetBaseRowValue(rowindex, tgrid.InnerTable.Columns.Column(tgrid.IDColumn).Index)) 'invalidate the row
                            Exit Sub
                        ElseIf boi.IsInGroup("4c3bcf40-e1e2-4adb-9f74-0c0c2c14b067") Then 'document deleted
                            tgrid.InvalidateData()
                        End If
                    End If
                    tgrid = Nothing
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the same filter as the delete handler but reloads whole grids, since a new item has no
    ''' row yet: always when the grid has a DocumentLink_ID column, otherwise only for an item of
    ''' the group. Every grid is visited.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As BusinessObjectInfo)
        If Host Is Nothing Then Exit Sub

        If boi.GUID = "f5ce0de0-7980-4e72-9316-c838aae2f5a0" OrElse
           boi.GUID = "53bf03eb-dd5b-4550-8297-8f9531c3a280" OrElse
           boi.IsInGroup("4c3bcf40-e1e2-4adb-9f74-0c0c2c14b067") Then 'documents

            For Each ctrl As Control In Host.GetControls()
                If TypeOf ctrl Is TreeGrid Then
                    Dim tgrid As TreeGrid = TryCast(ctrl, TreeGrid)
                    If Not tgrid.IgnoreRefresh AndAlso IsGridShowingDocumentsLinks(CType(ctrl, TreeGrid)) Then
                        If tgrid.InnerTable.Columns.Exists("DocumentLink_ID") Then
                            tgrid.InvalidateData()
                        ElseIf boi.IsInGroup("4c3bcf40-e1e2-4adb-9f74-0c0c2c14b067") Then 'document created
                            tgrid.InvalidateData()
                        End If
                    End If
                    tgrid = Nothing
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The base class handles the key first. The key is then checked separately against the Select
    ''' Case, the DeleteDocument block and the "Create:" block, in that order.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "TranslationWizard"
                CreateItem(Constants.Common.Objects.TranslationWizard.Guid).ShowDialog()
            Case "DocumentViewModeDetails"
                ' The visibility of m_icThumbnails marks the current mode: if thumbnails show,
                ' thumbnail mode is unchecked and the control is detached from its grid; otherwise
                ' details is already active and only its check is restored.
                If m_icThumbnails IsNot Nothing AndAlso m_icThumbnails.Visible Then
                    Menus("DocumentViewModeThumbnail").Checked = False
                    CType(Host.Control("ImageControlThumbnails").ParentControl, TreeGrid).ExternalSelectedControl = Nothing
                Else
                    Menus(Key).Checked = True
                End If
            Case "DocumentViewModeThumbnail"
                ' Without a thumbnail control there is nothing to switch to. If thumbnails already
                ' show, the check is restored; otherwise details is unchecked and the control
                ' becomes the grid's external selected control.
                If m_icThumbnails Is Nothing Then Exit Select
                If m_icThumbnails.Visible Then
                    Menus(Key).Checked = True
                Else
                    Menus("DocumentViewModeDetails").Checked = False
                    CType(Host.Control("ImageControlThumbnails").ParentControl, TreeGrid).ExternalSelectedControl = m_icThumbnails
                End If
            Case FollowActionKey
                FollowStatusChange()
            Case UnfollowActionKey
                UnfollowStatusChange()
        End Select

        If Key = "DeleteDocument" Then
            Dim mygrid As TreeGrid = Nothing
            ' If several grids show document links, the last one in host control order is used.
            For Each ctrl As Control In Host.GetControls()
                If TypeOf ctrl Is TreeGrid AndAlso IsGridShowingDocumentsLinks(CType(ctrl, TreeGrid)) Then
                    mygrid = CType(ctrl, TreeGrid)
                End If
            Next
            If mygrid IsNot Nothing Then
                ' now delete also the selected document
                Dim prompt As String = "BW2ItemDeletePrompt"
                Dim title As String = "BW2ItemDeleteTitle"
                ' A multi action takes the plural prompt with the generic title; a single action
                ' keeps the singular prompt and takes its title from the caption key of the
                ' configured business object.
                If ActionCallerInfo.IsMultiAction Then
                    prompt = "BW2ItemsDeletePrompt"
                Else
                    title = Portal.ConfigurationInfo.BusinessObjectInfos("d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8").CaptionKey
                End If
                Dim boids() As Long
                ' GetSelectedIDs fills boids in step with ids, so ids(i) and boids(i) describe the
                ' same selected row when passed to DeleteItem.
                Dim ids() As Long = mygrid.GetSelectedIDs(boids)

                Dim DeleteAllKey As String = "Delete"
                ' Two or more selected ids change the confirm button label from Delete to
                ' DeleteAll.
                If ids.Length > 1 Then
                    DeleteAllKey = "DeleteAll"
                End If
                ' Cancel is the default button; items are deleted only when OK is chosen.
                If MsgBox(prompt, title,
                          MessageBoxStyle.Question,
                          MessageBoxButtonStyle.OkCancel_DefaultCancel,
                          Nothing, "Cancel;" + DeleteAllKey) = MessageBoxButton.Ok Then
                    Application.Hourglass()
                    Try
                        For i As Integer = 0 To ids.GetUpperBound(0)
                            'Update progress
                            SetProgress(GetCaptionByKey("delete") & " " & CStr(i + 1) & " / " & CStr(ids.Length), CDbl(i) / CDbl(ids.Length))
                            Portal.DeleteItem(ids(i), boids(i))
                        Next
                    Finally
                        Application.EndHourglass()
                        'Close progress bar
                        SetProgress("")
                    End Try
                End If
            End If
        End If

        ' Only a left click on a key containing "Create:", case-insensitive, on an item that isn't
        ' read-only adds relations.
        If button = Windows.Forms.MouseButtons.Left AndAlso Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) >= 0 AndAlso
            Not [ReadOnly] Then

            Dim BOGuid As String = Nothing
            ' The GUID is the text after the first "Create:": "Menu/Create:abc" yields "abc", and
            ' a key that starts with the prefix yields the rest directly.
            If Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                BOGuid = Key.Substring(Key.IndexOf("Create:", StringComparison.InvariantCultureIgnoreCase) + "Create:".Length)
            Else
                BOGuid = Key.Substring("Create:".Length)
            End If
            Dim Create As Boolean = False
            Dim t As String
            ' Each AdditionalToolbarItems entry is a slash-separated path; only its last segment
            ' is compared, so "x/y/abc" matches the GUID "abc".
            For Each t In AdditionalToolbarItems ' Code AdditionalToolbarItems browse implementation
                Dim parts() As String = Split(t, "/")
                t = parts(parts.GetUpperBound(0))
                If (BOGuid = t) Then
                    Create = True
                    Exit For
                End If
            Next
            ' This one GUID is accepted even when AdditionalToolbarItems doesn't list it.
            If Create = False AndAlso BOGuid = "d0c4cc9e-6035-412d-bacf-894361af3bb3" Then
                Create = True
            End If
            If Create = True Then
                ' A new item is saved first because each relation stores this item's ID. A data
                ' exception goes to OnDataException, any other error shows its message, and both
                ' end the click without browsing.
                If ID = 0 Then
                    Try
                        Save()
                    Catch ex As BW2DataException

                        OnDataException(ex, Silent)
                        Exit Sub
                    Catch ex As System.Exception
                        MsgBox(ex.Message, "Prime", MessageBoxStyle.Exclamation,
                               MessageBoxButtonStyle.OKOnly,
                               Nothing,
                               "")
                        Exit Sub
                    End Try
                End If

                Dim where As String = String.Empty
                ' Only these two GUIDs restrict the browse with the identifier where clause; any
                ' other GUID browses with an empty filter.
                If BOGuid = "bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b" OrElse BOGuid = "9c8da30c-6cad-4b2c-af39-4ebfebd93a70" Then
                    Dim cat As String = GetIdentifierBrowseRestriction(BOGuid)
                    where = cat
                End If

                Dim result As MessageBoxButton
                Dim vals As Long() = BrowseMultiSelect(BOGuid,
                                                       where,
                                                       "", result, Nothing)

                ' Relations are added only when the dialog returned OK and at least one item was
                ' picked.
                If result = MessageBoxButton.OK AndAlso vals.Length > 0 Then
                    ' The IDs already related to this item are loaded once, so selected items that
                    ' are already linked are skipped.
                    Dim chk As Table = GetTable("SELECT ItemAdditionalRelation_Related_Item_ID FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID=" & ID)
                    Dim scpt As DBScript = Portal.CreateDBScript
                    ' Every new relation item is queued into one DB script that opens a
                    ' transaction and commits when scpt.Execute runs.
                    scpt.AddBeginTransaction()
                    scpt.AddCommitAllTransactionsOnExecute()
                    For Each selectedID As Long In vals
                        ' GetRowIndex searches column 0 of the loaded relations; a negative result
                        ' means this selected ID has no relation yet.
                        If chk.GetRowIndex(selectedID, 0) < 0 Then
                            Dim obj As OblaTec.BW2Browser.BusinessObjects.BusinessItem =
                                CreateItem("395e4af5-ce01-443d-be1d-0670331f27b7", True)
                            obj.Properties("ItemAdditionalRelation_Item_ID").Value = ID
                            obj.Properties("ItemAdditionalRelation_Related_Item_ID").Value = selectedID
                            obj.SaveAndCloseToDBScript(scpt)
                        End If
                    Next
                    scpt.Execute()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Limits the browse to identifiers in groups that this item's business object belongs to;
    ''' overridable, so a subclass can build another restriction.
    ''' </summary>
    Protected Overridable Function GetIdentifierBrowseRestriction(boguid As String) As String
        Return GetIdentifierSqlWhere(boguid, {UniqueId})
    End Function

    ''' <summary>
    ''' Starts from the always false " 0=1 ", which is returned when neither unique IDs nor boGuid
    ''' are given, or when the business objects share no group. Otherwise each business object
    ''' contributes its group ID list, the lists are intersected, and the remaining group GUIDs go
    ''' to the overload that builds the IN clause.
    ''' </summary>
    Public Shared Function GetIdentifierSqlWhere(Optional identifierBoGuid As String = Nothing, Optional itemUniqueIds() As Nortavex.ObjectModel.ItemUniqueId = Nothing, Optional boGuid As String = "") As String
        Dim res As String = " 0=1 " 'Sql always FALSE
        Dim identifierAssignmentLists As List(Of List(Of Long)) = New List(Of List(Of Long))()
        Dim distinctBoIds As HashSet(Of Long) = New HashSet(Of Long)()
        If itemUniqueIds Is Nothing OrElse Not itemUniqueIds.Any() Then
            ' With no items, boGuid alone supplies the single group list.
            If String.IsNullOrEmpty(boGuid) Then Return res
            Dim boObjInfo As BusinessObjectInfo = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(boGuid)
            distinctBoIds.Add(boObjInfo.ID)
            identifierAssignmentLists.Add(New List(Of Long)(boObjInfo.GetGroupIDs()))
        Else
            'Check item group assignments
            For Each uniqueID As ObjectModel.ItemUniqueId In itemUniqueIds
                ' Items of one business object share one group list, so each BOID is added only
                ' once however many of its items are passed.
                If distinctBoIds.Contains(uniqueID.Boid) Then Continue For
                Dim biObjInfo As BusinessObjectInfo = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(uniqueID.Boid)
                distinctBoIds.Add(uniqueID.Boid)
                identifierAssignmentLists.Add(New List(Of Long)(biObjInfo.GetGroupIDs()))
            Next
        End If

        Dim intersectedIds As HashSet(Of Long) = Nothing

        'intersect lists
        For Each assignmentList As List(Of Long) In identifierAssignmentLists
            ' The first list seeds the set and later ones narrow it: lists {1,2,3} and {2,3,4}
            ' leave {2,3}, and a further list {5} would leave it empty and keep " 0=1 ".
            If intersectedIds Is Nothing Then
                intersectedIds = New HashSet(Of Long)(assignmentList)
            Else
                intersectedIds.IntersectWith(assignmentList)
            End If
        Next

        'Get assignments common to all items
        If intersectedIds IsNot Nothing AndAlso intersectedIds.Count > 0 Then
            Dim guids As List(Of String) = New List(Of String)()
            For Each groupId As Long In intersectedIds
                ' Group IDs become GUIDs because the IN clause compares
                ' Identifier_BusinessObject_Guid.
                guids.Add(Portal.CurrentInstance.GetItemGUIDbyID(groupId))
            Next
            res = GetIdentifierSqlWhere(identifierBoGuid, guids.ToArray())
        End If

        Return res
    End Function

    ''' <summary>
    ''' Returns a fragment with the [{IDFIELD}] placeholder for the caller to replace. It keeps
    ''' active dimension identifiers, optionally only those of one identifier business object, and
    ''' only the given group GUIDs when any are passed; an empty array drops that condition.
    ''' </summary>
    Protected Shared Function GetIdentifierSqlWhere(identifierBoGuid As String, identifierGroupGuids As String()) As String
        Dim sql As String = " [{IDFIELD}] IN (SELECT Identifier_ID FROM twofIdentifiers JOIN terpDimensions ON Identifier_ID = Dimension_ID "
        sql &= " WHERE Dimension_Active = 1"

        If Not String.IsNullOrEmpty(identifierBoGuid) Then
            sql &= " AND Identifier_BOID = " & Portal.CurrentInstance.GetItemIDbyGUID(identifierBoGuid)
        End If

        If identifierGroupGuids.Length > 0 Then

            ' Example: GUIDs "a" and "b" add "AND Identifier_BusinessObject_Guid IN ('a','b')".
            sql &= " AND Identifier_BusinessObject_Guid IN ('"
            sql &= String.Join("','", identifierGroupGuids)
            sql &= "')"
        End If

        sql &= ") "

        Return sql
    End Function

    ''' <summary>
    ''' True only when name matches, case-insensitive, the property that GetPropertyAnyItemID picks,
    ''' and that property exists and has a browse GUID.
    ''' </summary>
    Protected Function IsAnyItemID(name As String) As Boolean
        If String.Equals(name, GetPropertyAnyItemID(), StringComparison.InvariantCultureIgnoreCase) _
            AndAlso Properties.Exists(name) AndAlso Properties(name).BrowseGUID <> "" Then Return True
        Return False
    End Function

    Private Sub UpdateAnyItemID(name As String)
        ' Errors are ignored statement by statement, so a failing caption or visibility update
        ' doesn't stop the steps after it.
        On Error Resume Next
        If name <> "" AndAlso Visible Then
            If Properties.Exists(name) Then
                With Properties(name)
                    ' An empty value hides the open button and every control bound to the
                    ' property.
                    If .IsEmpty Then
                        Dim openButton As Control = Host.Control("ButtonOpen_Item_ID")
                        If openButton IsNot Nothing Then
                            openButton.Visible = False
                        End If
                        For Each ctrl As Control In .GetControls
                            ctrl.Visible = False
                        Next
                    Else
                        ' The browse GUID and captions follow the business object of the item
                        ' currently referenced, so one property can point at items of different
                        ' types; a BOID of 0 leaves the controls as they are.
                        Dim boid As Long = Portal.GetItemBOID(CLng(.Value))
                        If boid Then
                            Dim bo As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(boid)
                            .BrowseGUID = bo.GUID
                            Dim ctrls() As Control = .GetControls
                            For Each cc As ICaptionControl In ctrls
                                cc.CurrentCaption = bo.CurrentCaption
                            Next
                            Dim openButton As Control = Host.Control("ButtonOpen_Item_ID")
                            If openButton IsNot Nothing Then
                                openButton.Visible = True
                            End If
                            For Each ctrl As Control In .GetControls
                                ctrl.Visible = True
                            Next
                        End If
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first of the four property names that exists on this item, checked in the order
    ''' shown; subclasses can override the choice.
    ''' </summary>
    Protected Overridable Function GetPropertyAnyItemID() As String
        Dim res As String
        If Properties.Exists("Case_Item_ID") Then
            res = "Case_Item_ID"
        ElseIf Properties.Exists("Activity_Item_ID") Then
            res = "Activity_Item_ID"
        ElseIf Properties.Exists("Discussion_Item_ID") Then
            res = "Discussion_Item_ID"
        ElseIf Properties.Exists("Document_Item_ID") Then
            res = "Document_Item_ID"
        End If
        Return res
    End Function

    Protected Overrides Sub OnSyncUIState(reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)

        'update any item Id property field
        If reason Is Nothing OrElse
          GetPropertyAnyItemID() = reason.Name Then
            UpdateAnyItemID(GetPropertyAnyItemID())
        End If


    End Sub

    ''' <summary>
    ''' Puts SaveAndNew just right of SaveAndClose when it isn't on the toolbar yet; if SaveAndClose
    ''' is missing it stays off. Repeated calls don't add it twice, and while present it is enabled
    ''' only when the item isn't read-only.
    ''' </summary>
    Protected Sub AddSaveNewButtonToToolbar()
        'Add Save and New to the toolbar
        If Host.ToolBar.GetPosition(Menus("SaveAndNew")) < 0 Then
            Dim cmi As MenuItem = Host.ToolBar.Item("SaveAndClose")
            If cmi IsNot Nothing Then
                Dim i As Integer = Host.ToolBar.GetPosition(cmi)
                If i >= 0 Then
                    Host.ToolBar.AddAtPosition(Menus("SaveAndNew"), i + 1)
                End If
            End If
        End If
        If Host.ToolBar.GetPosition(Menus("SaveAndNew")) >= 0 Then
            Host.ToolBar.Item("SaveAndNew").Enabled = Not [ReadOnly]
        End If
    End Sub

    Protected Overrides Sub OnServerItemEventDeleted(e As ItemEventArgs)
        ' A deleted subscription for this item and the current user means the item is no longer
        ' followed.
        If IsRelatedItemStatusUpdateSubscriptionEvent(e) Then
            UpdateItemStatusUpdateSubscriptionMenuItems(False)
        End If
    End Sub

    Protected Overrides Sub OnServerItemEventCreated(e As ItemEventArgs)
        ' A created subscription for this item and the current user means the item is now
        ' followed.
        If IsRelatedItemStatusUpdateSubscriptionEvent(e) Then
            UpdateItemStatusUpdateSubscriptionMenuItems(True)
        End If
    End Sub

    ''' <summary>
    ''' True only for a saved item whose business object is supported, when the event's item is a
    ''' status update subscription naming this item and the current user; a value missing from the
    ''' event makes it False.
    ''' </summary>
    Private Function IsRelatedItemStatusUpdateSubscriptionEvent(e As ItemEventArgs) As Boolean
        Dim isRelatedStatusChangeSubscription As Boolean = ID <> 0 AndAlso
            e.ItemId.Boid = Constants.Common.Objects.ItemStatusUpdateSubscription.Id AndAlso
            ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)().BusinessObjectSupported(BusinessObject.ID)

        Dim subscriptionItemId As Long
        isRelatedStatusChangeSubscription = isRelatedStatusChangeSubscription AndAlso
            e.TryGetValueAsInt64("UserItemStatusEventSubscription_Item_ID", subscriptionItemId) AndAlso ID = subscriptionItemId

        Dim userId As Long
        isRelatedStatusChangeSubscription = isRelatedStatusChangeSubscription AndAlso
            e.TryGetValueAsInt64("UserItemStatusEventSubscription_User_ID", userId) AndAlso userId = Portal.User.ID

        Return isRelatedStatusChangeSubscription
    End Function

    ''' <summary>
    ''' For a saved item exactly one action is enabled: Unfollow when subscribed, Follow otherwise;
    ''' with ID 0 both are disabled. A cell stays visible only if it holds a non-null item that is
    ''' either not one of the pair or enabled, so the disabled action's cell and any empty cell are
    ''' hidden.
    ''' </summary>
    Private Sub UpdateItemStatusUpdateSubscriptionMenuItems(subscribed As Boolean)
        If Host Is Nothing OrElse Host.ToolBar Is Nothing OrElse
           Not ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)().BusinessObjectSupported(BusinessObject.ID) Then Exit Sub

        'hide follow and unfollow actions if item shouldn't have subscription
        Menus.FindMenuItem(UnfollowActionKey).Enabled = If(ID = 0, False, subscribed)
        Menus.FindMenuItem(FollowActionKey).Enabled = ID <> 0 AndAlso Not subscribed
        For i As Integer = Host.ToolBar.CellCount - 1 To 0 Step -1
            Dim cell As ToolBarCell = Host.ToolBar.Cell(i)
            Dim items() As MenuItem = cell.GetChildren()
            cell.Visible = items.Any(Function(mi) mi IsNot Nothing AndAlso (Not UnfollowActionKey.Equals(mi.Key) AndAlso Not FollowActionKey.Equals(mi.Key) OrElse mi.Enabled))
        Next
    End Sub

    ''' <summary>
    ''' Needs a saved item and a subscription builder for its business object, or throws. The
    ''' subscription records user, item ID, BOID, a subject from the builder and the current time.
    ''' Failures are logged, not rethrown, and the item is closed in Finally whether saving worked
    ''' or not.
    ''' </summary>
    Private Sub FollowStatusChange()
        If ID = 0 Then
            Throw New ArgumentException("ID")
        End If

        Dim sbuilder As IItemSubscriptionBuilder = ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)().GetItemSubscriptionBuilder(BusinessObject.ID)
        If sbuilder Is Nothing Then
            Throw New ArgumentException("BusinessObject")
        End If

        Dim subscription As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
        Try
            subscription = Portal.CreateItem(Constants.Common.Objects.ItemStatusUpdateSubscription.Guid)
            subscription.Properties("UserItemStatusEventSubscription_User_ID").ManagedValue = Portal.User.ID
            subscription.Properties("UserItemStatusEventSubscription_Item_ID").ManagedValue = ID
            subscription.Properties("UserItemStatusEventSubscription_Item_BOID").ManagedValue = BusinessObject.ID
            subscription.Properties("UserItemStatusEventSubscription_Subject").ManagedValue = sbuilder.GetSubject(UniqueId)
            subscription.Properties("UserItemStatusEventSubscription_Date").ManagedValue = DateTime.Now
            subscription.SaveAndClose()
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        Finally
            BusinessItem.CloseItemIfOpen(subscription)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the current user's subscription for this item by SQL and deletes that subscription
    ''' item; a result of 0 deletes nothing.
    ''' </summary>
    Private Sub UnfollowStatusChange()
        If ID = 0 Then
            Throw New ArgumentException("ID")
        End If

        Dim sb As String = "SELECT UserItemStatusEventSubscription_ID
FROM terpUserItemStatusEventSubscriptions
WHERE UserItemStatusEventSubscription_User_ID = " & Portal.User.ID & " AND UserItemStatusEventSubscription_Item_ID = " & ID
        Dim subscriptionId As Long = Convert.ToInt64(Portal.GetSQLValue(sb))

        If subscriptionId Then
            Portal.DeleteItem(subscriptionId, Nortavex.Business.Constants.Common.Objects.ItemStatusUpdateSubscription.Id)
        End If
    End Sub
End Class
