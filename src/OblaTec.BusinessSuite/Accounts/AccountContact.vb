' Provides the business-item logic behind an account contact. On creation it seeds defaults from
' the parent account and, for saved contacts, adds read-only runtime properties that show the
' linked account's main phone and email. It registers menu entries that are placed into the
' document and recipient-role grids only when those grids raise control events, and menu clicks
' route back to the role add/remove and document-link handlers. Layout and after-save lock the
' account link once the contact belongs to an account, and the avatar is reloaded in the
' background after layout and after any document grid refresh. Shared actions switch the active
' flag of related contacts in one transactional script, asking first before deactivating contacts
' with live campaign subscriptions.
Imports OblaTec.BW2Global.BW2GlobalModule
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports Nortavex
Imports Nortavex.Shared
Imports Nortavex.Business
Imports Nortavex.BW2Client.Extensions
Imports OblaTec.BusinessSuite.Accounts
Imports OblaTec.BW2Browser

Namespace Accounts
''' <summary>
''' Contact item tied to an account; most behaviour hangs off the base class hooks (create, layout,
''' property change, control event, menu click) overridden below.
''' </summary>
Public Class AccountContact
    Inherits AccountRelatedBase

    ''' <summary>
    ''' Pixel size requested from the avatar loader in SetAvatar.
    ''' </summary>
    Private Const AvatarWidth As Integer = 160
    Private Const AvatarHeight As Integer = 200
    ''' <summary>
    ''' Used both to match the grid's control events and to look the grid up on the host, so it must
    ''' equal the control name in the layout.
    ''' </summary>
    Private Const TreeGridContactRolesName As String = "TGContactRoles"
    ''' <summary>
    ''' The two action keys are shared by Menus.Add, the toolbar insertion in OnControlEvent and the
    ''' Select Case in OnMenuItemClick; changing one without the others breaks the buttons.
    ''' </summary>
    Private Const AddContactRolesActionName As String = "AddContactRoles"
    Private Const RemoveContactRolesActionName As String = "RemoveContactRoles"

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Defaults are only offered to unsaved items (ID 0), so reopening an existing contact
        ' never overwrites stored values.
        If (Me.ID = 0) Then
            Me.TrySetDefaultValue("Account_Country_Dimension_ID", Me.Properties("AccountContact_Country_Dimension_ID"))
            ' The account default is only applied when the contact is created from a parent whose
            ' business object is the Account object, compared by business object ID.
            If (Not (Me.Parent) Is Nothing) AndAlso Me.Parent.BusinessObject.ID = Nortavex.Business.Constants.Accounts.Objects.Account.ID Then Me.TrySetDefaultValue("Account_ID", Me.Properties("AccountContact_Account_ID"))
        End If

        ' Runtime properties exist only for saved contacts; their text comes from the portal cache
        ' of the linked account, so they show the account's phone and email, not the contact's.
        If (Me.ID <> 0) Then
            Dim bp As BusinessProperty = Me.Properties.Add("Runtime_Account_Phone1MainNumber", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctPhoneNumber)
            bp.ManagedValue = Me.Portal.Cache.GetItemTextFormatted(CLng(Me.Properties("AccountContact_Account_ID").Value), "[{Account_Phone1}]")
            bp = Me.Properties.Add("Runtime_Account_Email1MainEmail", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctEmailAddress)
            bp.ManagedValue = Me.Portal.Cache.GetItemTextFormatted(CLng(Me.Properties("AccountContact_Account_ID").Value), "[{Account_Email1}]")
        End If
        ' These entries are only registered here; OnControlEvent inserts them into the document
        ' popup menu and the role grid toolbar when those grids ask.
        Menus.Add("AssignDocumentLinkRole", "AssignDocumentLinkRole", "actioninfo")

        Menus.Add(AddContactRolesActionName, "GridNewItem", "ClbDocumentSend", "TTTGridNewItem")
        Menus.Add(RemoveContactRolesActionName, "GridDeleteItem", "Delete", "TTTGridDeleteItem")
    End Sub

    ''' <summary>
    ''' When the account link is set to a concrete account ID, the contact takes over that account's
    ''' language. Unresolved ResolveID values, empty values and suppressed sub-requests are skipped.
    ''' Errors are only logged, so a failed lookup leaves the language unchanged instead of aborting
    ''' the edit.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        Dim parentItem As BusinessItem = Nothing
        Try
            If Not Me.SuppressSubRequests AndAlso sender.Name = "AccountContact_Account_ID" AndAlso Not sender.IsEmpty AndAlso Not TypeOf sender.Value Is ResolveID Then
                parentItem = Me.Portal.OpenItem(CLng(sender.Value), BusinessItem.OpenStyle.Normal, Nothing)
                Me.Properties("AccountContact_Language_Dimension_ID").Value = parentItem.Properties("Account_Language_Dimension_ID").Value
            End If
        Catch ex As Exception
            Me.Portal.Trace.Log(ex, Me)
        Finally
            ' The account opened for the lookup is closed in Finally so it is released even when
            ' reading its language throws.
            If Not parentItem Is Nothing AndAlso Not parentItem.IsClosed Then parentItem.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds bulk property-change entries for contacts beneath an existing "propertychange" menu
    ''' item; if that item is missing, no entries are added.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Int64, ByVal boi As BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim MainMenuItem As MenuItem = sharedactions.MenuItem("propertychange")
            Dim ContactActions() As PropertyChangeActionInfo = {New PropertyChangeActionInfo("AccountContact_Influence_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                                                                New PropertyChangeActionInfo,
                                                                New PropertyChangeActionInfo("AccountContact_Language_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                                                                New PropertyChangeActionInfo("AccountContact_Sales_Personnel_ID"),
                                                                New PropertyChangeActionInfo("AccountContact_Support_Personnel_ID"),
                                                                New PropertyChangeActionInfo,
                                                                New PropertyChangeActionInfo("AccountContact_Gift_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                                                                New PropertyChangeActionInfo,
                                                                New PropertyChangeActionInfo("AccountContact_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                                                                New PropertyChangeActionInfo("AccountContact_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None)}
            sharedactions.AddPropertyChangeActions(MainMenuItem, ItemID, boi, ContactActions)

        End If

    End Sub

    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        ' Three independent checks follow; one event can match more than one of them.
        If sender.Name = "TGDocuments" AndAlso TypeOf e Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
            Dim tmpTG As TreeGrid = DirectCast(sender, TreeGrid)
            Dim onspm As TreeGrid.OnShowPopupMenu = DirectCast(e, TreeGrid.OnShowPopupMenu)

            ' The link-role entry is offered only when the popup was opened on an existing row; a
            ' RowIndex of -1 or one past the last row gets the menu unchanged.
            If onspm.RowIndex > -1 AndAlso onspm.RowIndex < tmpTG.InnerTable.RowCount Then
                onspm.MenuBar.AddAtPosition(Me.Menus("AssignDocumentLinkRole"), 1)
            End If
        End If

        ' After any grid that shows documents reloads, the avatar is fetched again, since the
        ' linked avatar document may have changed.
        If TypeOf (sender) Is TreeGrid AndAlso e.Name = "AfterRefreshingData" Then
            If DirectCast(sender, TreeGrid).IsGridShowingDocuments Then SetAvatar()
        End If

        If (sender.Name = TreeGridContactRolesName AndAlso e.Name = "QueryMenuItemEnabled") Then
            Dim tg = CType(Me.Host.Control(TreeGridContactRolesName), TreeGrid)
            ' GetPosition < 0 guards against inserting the buttons again on every repeated
            ' QueryMenuItemEnabled event. Remove goes in at 0, then Add at 0 pushes it to 1,
            ' giving the order Add, Remove, separator.
            If tg IsNot Nothing AndAlso tg.ToolBar.GetPosition(Me.Menus(RemoveContactRolesActionName)) < 0 Then
                tg.ToolBar.AddAtPosition(Me.Menus(RemoveContactRolesActionName), 0)
                tg.ToolBar.AddAtPosition(Me.Menus(AddContactRolesActionName), 0)
                tg.ToolBar.AddSeparatorAfter(Me.Menus(RemoveContactRolesActionName))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a multi-line postal address from the contact's own database row. The ID comes from
    ''' the AccountContact_ID property, else from a property found as "_AccountContact_ID", else it
    ''' stays 0.
    ''' </summary>
    Public Overridable Function GetMailingAddressPrivate() As String
        Dim _accountcontactid As Int64 = 0
        If (Me.Properties.Exists("AccountContact_ID")) Then
            _accountcontactid = Me.Properties("AccountContact_ID").Value
        Else
            Dim prop As BusinessProperty = Me.FindProperty("_AccountContact_ID")
            If Not prop Is Nothing Then _accountcontactid = prop.Value
        End If

        Dim sql As String = "SELECT AccountContact_Salutation, AccountContact_Title, AccountContact_FirstName, AccountContact_MiddleName, AccountContact_LastName, AccountContact_AddressLine1, AccountContact_AddressLine2, AccountContact_Street, AccountContact_POBox, AccountContact_PostalCode, AccountContact_City, AccountContact_Country_Dimension_ID"
        sql = sql & " FROM terpAccountsContacts"
        sql = sql & " WHERE AccountContact_ID = " & _accountcontactid
        Dim t As Table = Me.GetTable(sql)

        Dim _mailingaddress As String = ""
        ' Name line: salutation and title first, then first and middle name, then last name, each
        ' pair trimmed. Example: "Mr", "", "Ann", "", "Lee" gives "Mr", then Trim("Mr" & " " &
        ' "Ann" & " " & "Lee") = "Mr Ann Lee".
        _mailingaddress = _mailingaddress & Trim(t.GetValue(0, "AccountContact_Salutation") & " " & t.GetValue(0, "AccountContact_Title"))
        _mailingaddress = Trim(_mailingaddress & " " & Trim(t.GetValue(0, "AccountContact_FirstName") & " " & t.GetValue(0, "AccountContact_MiddleName")) & " " & t.GetValue(0, "AccountContact_LastName")) & vbCrLf
        ' Each address part is added only when non-blank, so empty fields produce no empty lines.
        Dim s As String = Trim(t.GetValue(0, "AccountContact_AddressLine1"))
        If s <> "" Then _mailingaddress = _mailingaddress & s & vbCrLf
        s = Trim(t.GetValue(0, "AccountContact_AddressLine2"))
        If s <> "" Then _mailingaddress = _mailingaddress & s & vbCrLf
        s = Trim(t.GetValue(0, "AccountContact_Street"))
        If s <> "" Then _mailingaddress = _mailingaddress & s & vbCrLf
        s = Trim(t.GetValue(0, "AccountContact_POBox"))
        If s <> "" Then _mailingaddress = _mailingaddress & s & vbCrLf
        ' Postal code and city share one line; Trim drops the joining space when one of them is
        ' empty.
        s = Trim(t.GetValue(0, "AccountContact_PostalCode") & " " & t.GetValue(0, "AccountContact_City"))
        If s <> "" Then _mailingaddress = _mailingaddress & s & vbCrLf
        ' Each Replace halves runs of line breaks that come from values already holding a break,
        ' so after three passes a run of up to eight collapses to one.
        _mailingaddress = Replace(_mailingaddress, vbCrLf & vbCrLf, vbCrLf)
        _mailingaddress = Replace(_mailingaddress, vbCrLf & vbCrLf, vbCrLf)
        _mailingaddress = Replace(_mailingaddress, vbCrLf & vbCrLf, vbCrLf)
        Return _mailingaddress
    End Function

    ''' <summary>
    ''' For a new contact, the account field is locked only when it is sub-created from the parent
    ''' account whose ID it already holds. For a saved, visible contact it is always locked, and a
    ''' missing control is ignored.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        If ID = 0 Then
            'Account_ID disable input in case of subcreate
            Dim AccountID = CType(Me.Properties("AccountContact_Account_ID").Value, Int64)
            If Not Me.Parent Is Nothing AndAlso Me.Parent.Properties.Exists("Account_ID") AndAlso Me.Parent.ID = AccountID Then
                Me.Properties("AccountContact_Account_ID").FindControl.Enabled = False
            End If
        ElseIf Me.Visible Then
            Try
                Me.Properties("AccountContact_Account_ID").FindControl.Enabled = False
            Catch ex As Exception
            End Try
        End If

        ' Avatar loading runs for new and saved items alike; SetAvatar returns early when the
        ' layout has no Avatar control.
        SetAvatar()
    End Sub

    ''' <summary>
    ''' Repeats the lock from OnLayout so a contact saved for the first time gets its account field
    ''' disabled without another layout pass.
    ''' </summary>
    Private Sub AccountContact_AfterSave(sender As BusinessItem) Handles MyBase.AfterSave
        If Me.Visible Then
            Try
                Me.Properties("AccountContact_Account_ID").FindControl.Enabled = False
            Catch ex As Exception
            End Try
        End If
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        ' Keys match the names passed to Menus.Add in OnCreate; the grids are looked up by control
        ' name on the host.
        Select Case Key

            Case AddContactRolesActionName
                Dim tgContactRoles As TreeGrid = DirectCast(Me.Host.Control(TreeGridContactRolesName), TreeGrid)
                AddContactRoles(tgContactRoles)
            Case RemoveContactRolesActionName
                Dim tgContactRoles As TreeGrid = DirectCast(Me.Host.Control(TreeGridContactRolesName), TreeGrid)
                RemoveContactRoles(tgContactRoles)
            Case "AssignDocumentLinkRole"
                Dim tmpTG As TreeGrid = DirectCast(Me.Host.Control("TGDocuments"), TreeGrid)
                SetDocumentLinkRole(tmpTG)

        End Select

    End Sub

    Private Sub AddContactRoles(tg As TreeGrid)
        ' The contact is saved first so it has an ID for the filter and for the inserted role
        ' rows.
        If ID = 0 Then Save()

        ' Browse filter that hides delivery document types already assigned to this contact.
        Dim filter = $"NOT EXISTS (
SELECT ContactRecipientRole_DeliveryDocumentType_Dimension_ID 
FROM terpContactsRecipientsRoles 
WHERE ContactRecipientRole_DeliveryDocumentType_Dimension_ID = Dimension_ID
AND ContactRecipientRole_AccountContact_ID = {ID})"
        Dim selectedIDs = BrowseMultiSelect(Nortavex.Business.Constants.Accounts.Objects.DeliveryDocumentType.Guid, filter)
        If selectedIDs IsNot Nothing AndAlso selectedIDs.Length > 0 Then
            ' A recipient role may belong to only one contact per account, so the selection is
            ' checked against all contacts of the same account before anything is written.
            Dim sql = $"SELECT ContactRecipientRole_AccountContact_ID, ContactRecipientRole_DeliveryDocumentType_Dimension_ID 
FROM terpContactsRecipientsRoles
INNER JOIN terpAccountsContacts ON ContactRecipientRole_AccountContact_ID = AccountContact_ID
WHERE AccountContact_Account_ID = {Properties("AccountContact_Account_ID").ValueAsInt64}
AND ContactRecipientRole_DeliveryDocumentType_Dimension_ID IN ({String.Join(",", selectedIDs)})"

            Dim t = Portal.GetTableNoCacheUpdate(sql)
            ' On conflict, the first clashing row is reported and nothing is inserted.
            If t.RowCount > 0 Then
                Dim ex = New LocalizableException("ContactRecipientRoleConflict", "Recipient role [{deliveryDocumentTypeDimensionId:medium}] can not be assigned because it is already assigned to [{accountContactId:medium}]")
                ex.LocalizableMessage.SetId("deliveryDocumentTypeDimensionId", t.GetValueAsInt64(0, "ContactRecipientRole_DeliveryDocumentType_Dimension_ID"))
                ex.LocalizableMessage.SetId("accountContactId", t.GetValueAsInt64(0, "ContactRecipientRole_AccountContact_ID"))
                Throw ex

            End If

            ' All inserts share one transactional script, so either every selected role is stored
            ' or none is.
            Using script = Portal.CreateTransactionalDBScript()
                For Each roleId In selectedIDs
                    script.AddSQL("INSERT INTO terpContactsRecipientsRoles (ContactRecipientRole_DeliveryDocumentType_Dimension_ID, ContactRecipientRole_AccountContact_ID) VALUES (@1, @2)", roleId, ID)
                Next
                script.Execute()
            End Using
            tg.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Deletes role rows by their own ContactRecipientRole_ID as the grid reports them; an empty
    ''' selection changes nothing.
    ''' </summary>
    Private Sub RemoveContactRoles(tg As TreeGrid)
        Dim selectedIDs As Int64() = tg.GetSelectedIDs
        If selectedIDs.Any() Then
            Me.Portal.GetItemBOID(Me.ID)
            Using script = Me.Portal.CreateTransactionalDBScript()
                For Each roleId In selectedIDs
                    script.AddSQL("DELETE FROM terpContactsRecipientsRoles WHERE ContactRecipientRole_ID IN (" & String.Join(", ", selectedIDs) & ")")
                Next
                script.Execute()
            End Using
            ' The grid is reloaded only after the script has run, so it shows the committed state.
            tg.RefreshData()
        End If

    End Sub

    Public Overrides Sub MoveRelationsTo()
        MoveRelationsTo("d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab", 0, "", "")
    End Sub

    <CallableAction()>
    Public Sub ConvertToExternalEmployee()

        ' Turns the contact into a personnel record, then copies every AccountContact_ property
        ' that has a Personnel_ counterpart into the personnel row via an UPDATE.
        Using script As DBScript = Me.Portal.CreateDBScript()
            Dim Personnelboi As BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos("2c99cbc3-03ac-49d6-ac5a-573449b48b0b")
            Dim UpdatePersonnelSQL As String = ""
            Dim UpdatePersonnelPropertySQL As String = ""
            'Ansprechpartnerdaten auf Mitarbeiterdaten kopieren (gleiche Namen)
            Dim propnames() As String = Me.Properties.GetNames
            For i As Integer = 0 To propnames.Length - 1
                Dim bp As BusinessProperty = Me.Properties(propnames(i))
                If bp.Name.StartsWith("AccountContact_") Then
                    ' Mapping by suffix: AccountContact_FirstName becomes Personnel_FirstName.
                    Dim personnelpropname As String = "Personnel_" & bp.Name.Substring("AccountContact_".Length)
                    ' Properties without a counterpart on the personnel object are skipped rather
                    ' than producing an invalid column.
                    If Not Personnelboi.PropertyInfos.KeyExists(personnelpropname) Then Continue For
                    ' Each value is formatted by data type: dates as timestamps, decimals as
                    ' numbers, integers and IDs via CLng, and strings quoted through CDBStr.
                    If bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                        If UpdatePersonnelPropertySQL <> "" Then UpdatePersonnelPropertySQL &= ","
                        UpdatePersonnelPropertySQL &= personnelpropname & "=" & BusinessProperty.GetTimeStamp(CDate(bp.Value), DateFormat.GeneralDate)
                    ElseIf bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal Then
                        If UpdatePersonnelPropertySQL <> "" Then UpdatePersonnelPropertySQL &= ","
                        UpdatePersonnelPropertySQL &= personnelpropname & "=" & CDec(bp.Value)
                    ElseIf bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger OrElse bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger OrElse bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal Then
                        If UpdatePersonnelPropertySQL <> "" Then UpdatePersonnelPropertySQL &= ","
                        UpdatePersonnelPropertySQL &= personnelpropname & "=" & CLng(bp.Value)
                    ElseIf bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        If UpdatePersonnelPropertySQL <> "" Then UpdatePersonnelPropertySQL &= ","
                        UpdatePersonnelPropertySQL &= personnelpropname & "=" & CLng(bp.Value)
                    ElseIf bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString OrElse bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString Then
                        If UpdatePersonnelPropertySQL <> "" Then UpdatePersonnelPropertySQL &= ","
                        UpdatePersonnelPropertySQL &= personnelpropname & "=" & CDBStr(bp.Value)
                    End If
                End If
            Next
            If UpdatePersonnelPropertySQL <> "" Then
                UpdatePersonnelSQL = "UPDATE terpPersonnels SET "
                UpdatePersonnelSQL &= UpdatePersonnelPropertySQL
                UpdatePersonnelSQL &= " WHERE Personnel_ID=" & Me.ID
            End If

            ' The conversion is queued on the script before the UPDATE is added, so the UPDATE
            ' runs after it and targets the personnel row with the same ID.
            Me.ConvertTo(Personnelboi, script)
            script.AddSQL(UpdatePersonnelSQL)
            script.Execute()
            ' The cached item info is dropped after execution so later lookups see the converted
            ' record.
            script.Portal.RemoveItemInfoCache(Me.ID, Me.GUID)
        End Using
    End Sub
    Protected Overrides Function CreateVCard() As Personnels.VCard
        Dim vc As Personnels.VCard = MyBase.CreateVCard
        ' Base vCard contents are supplemented with the contact's own data.
        vc.FillFromContact(Me)
        Return vc
    End Function

    ''' <summary>
    ''' Property names used to build a map query for the contact's address.
    ''' </summary>
    Protected Overrides Function GetGoogleMapsQueryProperties() As String()
        Return New String() {"Street", "PostalCode", "AccountContact_City", "AccountContact_HouseNumber", "State", "Country_Dimension_ID"}
    End Function
    ''' <summary>
    ''' Sets the related contacts active status to true.
    ''' </summary>
    ''' <param name="aci">The caller information.</param>
    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub SetActive(ByVal aci As ActionCallerInfo)
        Dim item As BusinessItem = aci.GetCallingBusinessItem()
        If item IsNot Nothing AndAlso aci.RelatedItemIDRange.Any Then
            ' A calling contact is saved and unlocked first so its pending edits are stored before
            ' the batch reopens and saves the same items.
            If TypeOf (item) Is AccountContact Then DirectCast(item, AccountContact).SaveAndUnlock()
            SetAccountContactsActive(item.Portal, aci.RelatedItemIDRange, True)
        End If
    End Sub

    ''' <summary>
    ''' Sets the related contacts active status to false.
    ''' </summary>
    ''' <param name="aci">The caller information.</param>
    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub SetInactive(ByVal aci As ActionCallerInfo)
        Dim item As BusinessItem = aci.GetCallingBusinessItem()
        If item IsNot Nothing AndAlso aci.RelatedItemIDRange.Any Then
            If TypeOf (item) Is AccountContact Then DirectCast(item, AccountContact).SaveAndUnlock()

            ' Before deactivating, looks for related contacts that still have active campaign
            ' targets with subscription status 0 or 3.
            Dim sql As String = $"SELECT DISTINCT(CampaignTarget_AccountContact_ID)
FROM terpCampaignTargets 
WHERE CampaignTarget_Active = 1
AND CampaignTarget_AccountContact_ID IN ({String.Join(", ", aci.RelatedItemIDRange)})
AND CampaignTarget_SubscriptionStatus IN (0, 3)"

            Dim t As Table = item.Portal.GetTableNoCacheUpdate(sql)
            If (t.RowCount > 0) Then
                Dim localizableMessage As New LocalizableMessage("ContactActiveCampaignTargets", "Contact(s) [{contacts}] has active campaign subscriptions. Are you sure you want deactivate them?")
                ' Contacts are listed by their cached medium text, comma-separated.
                localizableMessage.SetString("contacts", $"{String.Join(",", DataTableProviderHelper.GetTableRows(t).Select(Function(r) item.Portal.Cache.GetItemTextMedium(r.AsInt64("CampaignTarget_AccountContact_ID"))))}")
                ' The default answer is No; answering No returns before any contact is changed.
                Dim answer = item.Ask(Of IInteractive)(YesNoResult.No, OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(localizableMessage))

                If (answer = OblaTec.BW2Browser.YesNoResult.No) Then
                    Return
                End If
            End If

            SetAccountContactsActive(item.Portal, aci.RelatedItemIDRange, False)
        End If
    End Sub

    ''' <summary>
    ''' For each ID, the campaign service updates that contact's campaign targets, then the contact
    ''' is opened, its active flag set and its save queued in the same transactional script.
    ''' Everything is executed once at the end, so either all contacts change or none do.
    ''' </summary>
    Private Shared Sub SetAccountContactsActive(ByVal portal As Portal, ByVal ids As IEnumerable(Of Int64), ByVal isActive As Boolean)
        Dim campaignTargetActivationService As Nortavex.Business.CRM.Projects.Campaigns.ICampaignTargetActivationService = ContainerFactory.GetItem(Of Nortavex.Business.CRM.Projects.Campaigns.ICampaignTargetActivationService)()
        Using scr = portal.CreateTransactionalDBScript()
            For Each id As Int64 In ids
                campaignTargetActivationService.SetAccountContactActive(scr, id, isActive)

                Dim bi As BusinessItem = scr.Portal.OpenItem(id)
                Try
                    bi.Properties("AccountContact_Active").Value = isActive
                    bi.SaveAndCloseToDBScript(scr)
                Finally
                    ' Each opened item is closed in Finally, even when setting the flag or queuing
                    ' the save throws.
                    BusinessItem.CloseItemIfOpen(bi)
                End Try
            Next
            scr.Execute()
        End Using
    End Sub

    ''' <summary>
    ''' Loads the avatar on a worker thread through ObjectPictureLoader and then assigns it to the
    ''' Avatar picture control, if the layout has one.
    ''' </summary>
    Private Async Sub SetAvatar()
        Dim avatar = DirectCast(Host.Control("Avatar"), Picture)
        If avatar Is Nothing Then Return

        Await ExecuteAsInteractiveAsync(Of IInteractive)(
        Async Function(i As IInteractive)
            Dim bmp = Await Task.Run(Function() ObjectPictureLoader.LoadAvatar(ID, Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentLinkRoleContactAvatar.ID, AvatarWidth, AvatarHeight))
            ' The item may have been closed while the load ran, so the control is only touched
            ' while the item is open and still hosted.
            If IsClosed OrElse Host Is Nothing Then Return
            avatar.Picture = bmp
        End Function)
    End Sub
End Class
End Namespace
