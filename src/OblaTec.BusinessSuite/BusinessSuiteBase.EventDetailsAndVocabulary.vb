' Collects server-event data for item changes, supplies item-scoped context menu actions and
' multi-select creation of attribute records, and keeps caption and description texts in step with
' a vocabulary entry. On update, create and delete events the event-detail methods read the
' business object's assignment and notify-on-change definitions from container-resolved providers,
' and write flag keys and current/original value pairs into the event's string dictionary. The
' vocabulary methods work as a pair: CheckVocabularyFields sets control visibility and read-only
' state, and ChangeVocabularyValues copies the five numbered texts from terpCaptions or
' terpDescriptions when the referenced ID changes. The ReplaceTextWithTextBlock actions let the
' user browse for a text block and copy its string columns into matching properties.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BusinessSuite.Attributes
Imports OblaTec.BW2Browser
Imports Nortavex
Imports Nortavex.Business.Common.ItemFollowing
Partial Public Class BusinessSuiteBase
    Inherits BW2Browser.BusinessObjects.BusinessItem

	''' <summary>
	''' Builds a WHERE-clause fragment over ItemMessage_Module* flag columns from the groups this
	''' item's business object belongs to. IsOpen suppresses the "...Change=1" terms and IsChange
	''' suppresses the plain "=1" terms. An object in no listed group yields "", so callers can
	''' append the result unconditionally.
	''' </summary>
	Private Function GetModuleSQL(Optional ByVal IsOpen As Boolean = False, Optional ByVal IsChange As Boolean = False) As String
            Const GroupGUID_Sales As String = "43775196-694c-4b9b-b3e7-d7dc3920170d" 'Verkauf, Sales
            Const GroupGUID_DEB As String = "24cb361e-52d3-4d4b-a688-da148ea152b1" 'Debitoren, Sales
            Const GroupGUID_WH As String = "6e68e956-f2a1-4a6e-a1c9-0a0d5ad2a425" 'Warenlogistik, Warehouse
            Const GroupGUID_Purchase As String = "1b7d87ba-2dcd-4407-8a3f-3297cb869963" 'Einkauf, Purchase
            Const GroupGUID_CRED As String = "02f69402-b7f9-429f-acfa-04ebbedf3861" 'Kreditoren, Creditors
            Const GroupGUID_WarehouseUnits As String = "c6d17bd5-93de-4754-9487-37f855768e86" 'Warehouse Units, Warehouse
            Const GroupGUID_Services_Root As String = "d0d7bf64-2fb9-4da6-a843-f0285392c5a0" 'Dienstleistungen + Reparaturen Wurzel, Services
            Const GroupGUID_Activities_Root As String = "8544b007-0421-49f9-9944-8270b27ec42e" 'Activities Tree Root, Activities Root Node
            Const GroupGUID_Vehicles_Root As String = "87d62c70-a7f5-4dee-9245-78cf191ed2da" 'Fahrzeuge Wurzel, Vehicles Root Node
            Const GroupGUID_Helpdesk_Root As String = "3fcfbdce-e273-49d1-8a93-b06950205df7" 'Helpdesk Root, Helpdesk Root Node
            Const GroupGUID_Projects_Tree_Root As String = "37fb636f-8d25-44f6-ac07-ca80c335963e" 'Projects Tree Root, Projects Root Node
            Const GroupGUID_EDB As String = "995837f1-b13f-4010-aef1-85d6b56b8797" 'Accounts Groups, Accounts
            Const GroupGUID_Products As String = "a91394fa-4495-4c0a-9f1b-fbd334ddeefe" 'Products, Products
            Dim Modules As String = ""
            Dim OutGUIDSQL As String = ""

            Dim BSI As BusinessItem = GetModuleSQLBusinessItem()

            ' Sales and Debtors are checked together so an object in both produces the two-entry
            ' list "Sales;Debtors".
            If BSI.BusinessObject.IsInGroup(GroupGUID_Sales) Then
                If BSI.BusinessObject.IsInGroup(GroupGUID_DEB) Then
                    Modules = "Sales;Debtors"
                Else
                    Modules = "Sales"
                End If
            Else
                If BSI.BusinessObject.IsInGroup(GroupGUID_DEB) Then
                    Modules = "Debtors"
                End If
            End If

            ' When the object is in Purchase or Creditors, this block assigns Modules rather than
            ' appending, so it takes the place of any Sales/Debtors value set above.
            If BSI.BusinessObject.IsInGroup(GroupGUID_Purchase) Then
                If BSI.BusinessObject.IsInGroup(GroupGUID_CRED) Then
                    Modules = "Purchase;Creditors"
                Else
                    Modules = "Purchase"
                End If
            Else
                If BSI.BusinessObject.IsInGroup(GroupGUID_CRED) Then Modules = "Creditors"
            End If

            ' Warehouse is appended to any earlier list. Each later ElseIf branch instead assigns
            ' a single module name, so at most one of those names ends up in the result.
            If BSI.BusinessObject.IsInGroup(GroupGUID_WH) OrElse BSI.BusinessObject.IsInGroup(GroupGUID_WarehouseUnits) OrElse BSI.BusinessObject.IsInGroup(GroupGUID_Vehicles_Root) Then
                Modules = If(Modules = "", "Warehouse", Modules & ";Warehouse")
            ElseIf BSI.BusinessObject.IsInGroup(GroupGUID_Services_Root) Then
                Modules = "Services"
            ElseIf BSI.BusinessObject.IsInGroup(GroupGUID_Activities_Root) Then
                Modules = "Activities"
            ElseIf BSI.BusinessObject.IsInGroup(GroupGUID_Helpdesk_Root) Then
                Modules = "Helpdesk"
            ElseIf BSI.BusinessObject.IsInGroup(GroupGUID_Projects_Tree_Root) Then
                Modules = "Projects"
            ElseIf BSI.BusinessObject.IsInGroup(GroupGUID_EDB) Then
                Modules = "Accounts"
            ElseIf BSI.BusinessObject.IsInGroup(GroupGUID_Products) Then
                Modules = "Products"
            End If

            If Modules = "" Then
                Return ""
            Else
                ' Each module name produces up to two OR terms. Example: Modules "Sales;Debtors"
                ' with both flags False gives " OR ItemMessage_ModuleSales=1 OR
                ' ItemMessage_ModuleSalesChange=1 OR ItemMessage_ModuleDebtors=1 OR
                ' ItemMessage_ModuleDebtorsChange=1".
                Dim ModuleNames As String() = Split(Modules, ";")
                For i As Integer = 0 To ModuleNames.GetUpperBound(0)
                    If Not IsChange Then
                        OutGUIDSQL = OutGUIDSQL & " OR ItemMessage_Module" & ModuleNames(i) & "=1"
                    End If
                    If Not IsOpen Then
                        OutGUIDSQL = OutGUIDSQL & " OR ItemMessage_Module" & ModuleNames(i) & "Change=1"
                    End If
                Next
                ' Substring(4) removes the leading " OR " (four characters) from the first term,
                ' and the terms are wrapped as " AND (...)" so the fragment can be appended
                ' directly after an existing condition.
                OutGUIDSQL = " AND (" & OutGUIDSQL.Substring(4) & ")"
                Return OutGUIDSQL
            End If

	End Function

    ''' <summary>
    ''' Runs after an item has been deleted on the server. It attaches the assignment snapshot built
    ''' by GetItemAssignmentEventDetailsOnDelete, which may be an empty dictionary, to the event
    ''' before the base class handler is invoked.
    ''' </summary>
    Public Shared Sub OnPostServerDeleteEvent(ByVal se As PostServerEventStructure)
	    ' Create item deleted event
	    se.AddData(GetItemAssignmentEventDetailsOnDelete(se.Dbs.Portal, se.Item_ID, se.Item_BOID))

	    BW2Browser.Tools.ReflectionInfo.InvokeBaseClass()
	End Sub

	''' <summary>
	''' Records assignment-property changes on create and update events so that later event
	''' processing can see both the new and the original value. Create events raised by the service
	''' user are skipped, as are business objects whose provider does not allow assignment events.
	''' </summary>
	Private Sub AddItemAssignmentEventDetails(ByVal se As PostServerEventStructure)
	    If se.EventType <> BW2Global.ServerEventEnum.CreateEvent AndAlso se.EventType <> BW2Global.ServerEventEnum.UpdateEvent Then Return
	    If se.EventType = BW2Global.ServerEventEnum.CreateEvent AndAlso Portal.User.IsServiceUser = True Then Return

	    Dim itemAssignmentEntryProvider As IItemAssignmentEntryProvider = ContainerFactory.GetItem(Of IItemAssignmentEntryProvider)()
	    If Not itemAssignmentEntryProvider.BusinessObjectAllowsAssignmentEvents(BusinessObject.ID) Then Return

	    ' get all possible assignment properties for this bo definition
	    Dim assignmentEntries As IEnumerable(Of ItemAssignmentEntry) = (From item In itemAssignmentEntryProvider.GetEntries()
	                                                                   Where item.Boid = BusinessObject.ID
	                                                                   Select item)

	    ' True only when the item was in the recycle bin before this save and is no longer there,
	    ' i.e. it is being restored. A restore counts as a change for every assignment property
	    ' even if the property value itself is unchanged.
	    Dim recoverFromRecyleBin As Boolean = WasDeletedToRecycleBin() AndAlso Not IsDeletedToRecycleBin()

	    For Each assignmentEntry In assignmentEntries
	        ' check if the property exists
	        If Not Properties.Exists(assignmentEntry.PropertyName) Then
	            ' A configured property name that this object does not have is logged and skipped,
	            ' so one bad entry does not stop the remaining entries from being recorded.
	            Portal.Trace.Log($"ItemAssignmentSubscription: Wrong property name [{assignmentEntry.PropertyName}] for business object [{BusinessObject.CurrentCaption}] ", Me)
	            Continue For
	        End If

	        ' check if is changed and add entry or if restorting of an item from the recycle bin has happened
	        Dim assignedToProp As BusinessProperty = Properties(assignmentEntry.PropertyName)
	        If recoverFromRecyleBin Then
	            ' This is set inside the loop, so the restored flag is written only when at least
	            ' one configured assignment property exists on the object.
	            se.DataDictionary(ItemRestoredEventKey) = "1"
	        End If

	        If Not (assignedToProp.HasChanged OrElse recoverFromRecyleBin) Then
	            Continue For
	        End If

	        ' The assigned flag is written once per event, however many assignment properties
	        ' changed.
	        If Not se.DataDictionary.ContainsKey(ItemAssignedEventKey) Then
	            ' adding ItemAssignedEventKey with value one in pvw_eventdataitem table
	            se.DataDictionary(ItemAssignedEventKey) = "1"
	        End If

	        ' adding propertyName and propertyValue to se.AddData  -> in the pvw_eventdataitem table
	        se.DataDictionary(assignmentEntry.PropertyName) = assignedToProp.ValueAsInt64.ToString()
	        ' adding original propertyName and  original propertyValue to se.AddData  -> in the pvw_eventdataitem table
	        se.DataDictionary(OriginalPropertyValuePrefix & assignmentEntry.PropertyName) = CLng(assignedToProp.OriginalValue).ToString()
	    Next
	End Sub

	''' <summary>
	''' Builds the event details for a deleted item from its persisted row: the assigned and deleted
	''' flags, the original value of each valid assignment property, and, where a subscription
	''' builder supports the object, the item caption. The method returns an empty dictionary at
	''' each early exit, so the caller can always add the result.
	''' </summary>
	Protected Shared Function GetItemAssignmentEventDetailsOnDelete(ByVal portal As BW2Browser.Portal, ByVal id As Object, ByVal boid As Long) As Dictionary(Of String, String)
	    Dim result As New Dictionary(Of String, String)

	    ' Only a boxed Long is processed. Composite string IDs and any other ID types return the
	    ' empty dictionary.
	    If id.GetType() IsNot GetType(Long) Then
	        ' id can be a string like "1234_720" where the first part represents the itemid and the second part represents some other id 
	        ' in this case it is better to do nothing - alternatively überprüfen ob die ganze id als Item_ID existiert
	        Return result
	    End If
	    Dim _itemId As Long = id
	    Dim itemAssignmentEntryProvider As IItemAssignmentEntryProvider = ContainerFactory.GetItem(Of IItemAssignmentEntryProvider)()
	    If Not itemAssignmentEntryProvider.BusinessObjectAllowsAssignmentEvents(boid) Then Return result
	    Dim assignmentEntries As IEnumerable(Of ItemAssignmentEntry) = itemAssignmentEntryProvider.GetEntries().Where(Function(entry) entry.Boid = boid)
	    If Not assignmentEntries.Any() Then Return result

	    Dim assignmentProperties As BW2Browser.Infos.BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos(boid)
	    ' check if the property exists
	    Dim validProperties As New List(Of String)
	    ' Property names are validated against the configuration's property infos, because this
	    ' shared method has no item instance. Names that fail are logged and left out of the
	    ' SELECT.
	    For Each assignmentEntry In assignmentEntries
	        If Not assignmentProperties.PropertyInfos.KeyExists(assignmentEntry.PropertyName) Then
	            portal.Trace.Log($"ItemAssignmentSubscription: Wrong property name [{assignmentEntry.PropertyName}] for business object [{assignmentProperties.CurrentCaption}] ", Nothing)
	            Continue For
	        End If

	        validProperties.Add(assignmentEntry.PropertyName)
	    Next

	    If Not validProperties.Any() Then Return result

	    ' Selects only the validated columns from the object's joined tables for this single
	    ' Item_ID. Example: properties A and B with ID 42 give "SELECT A, B FROM <joined tables>
	    ' WHERE Item_ID=42".
	    Dim query As String = $"SELECT {String.Join(", ", validProperties)} FROM {assignmentProperties.GetSQLTablesJoined()} WHERE Item_ID={_itemId}"
	    Dim tb As BW2Browser.Tools.Table = portal.GetTableNoCacheUpdate(query)
	    ' If no row is found, no flags are written, so nothing downstream is triggered for this
	    ' delete.
	    If tb.RowCount = 0 Then Return result

	    ' adding ItemAssignedEventKey with value one in pvw_eventdataitem table =>
	    ' this is needed so the proccessing of the assignnment event for this itemid will proccess (in the ItemAssignmentSubscriptionOnEvent)
	    result(ItemAssignedEventKey) = "1"

	    ' adding ItemDeletedEventKey with value one in pvw_eventdataitem table
	    result(ItemDeletedEventKey) = "1"

	    For Each validProperty In validProperties
	        ' adding original propertyName and  original propertyValue to se.AddData  -> in the pvw_eventdataitem table
	        Dim propertyValue As Long = tb.GetValueAsInt64(0, validProperty)
	        result($"{OriginalPropertyValuePrefix}{validProperty}") = propertyValue.ToString()
	    Next
	   
	    Dim subscriptionBuilderProvider As IItemSubscriptionBuilderProvider = ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)()
	    ' The caption key is optional. Without a supported builder, the flags and original values
	    ' collected so far are still returned.
	    If Not subscriptionBuilderProvider.BusinessObjectSupported(boid) Then Return result
	    
	    Dim subscriptionBuilder = subscriptionBuilderProvider.GetItemSubscriptionBuilder(boid)

	    ' adding caption to se.AddData -> in the pvw_eventdataitem table
	    result(ItemDeletedCaptionKey) = subscriptionBuilder.GetSubject(New Nortavex.ObjectModel.ItemUniqueId(_itemId, boid))

	    Return result
	End Function

	''' <summary>
	''' On update events, records each changed property that the subscription builder marks as
	''' notify-on-change, as a new/original text pair. Items being moved to the recycle bin are
	''' skipped, so a delete-to-bin is not reported as a status update.
	''' </summary>
	Private Sub AddItemStatusUpdateEventDetails(ByVal se As PostServerEventStructure)
	    If se.EventType <> BW2Global.ServerEventEnum.UpdateEvent OrElse IsDeletedToRecycleBin() Then Return
	    Dim itemSubscriptionBuilder As IItemSubscriptionBuilder = ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)().GetItemSubscriptionBuilder(BusinessObject.ID)

	    If IsNothing(itemSubscriptionBuilder) Then Return

	    ' collecting all propertynames with the notify on change annotation.
	    Dim notifyOnChangePropertyNames As IEnumerable(Of String) = itemSubscriptionBuilder.GetNotifyOnChangePropertyNames()
	    If Not notifyOnChangePropertyNames.Any() Then Return

	    For Each notifyOnChangePropertyName As String In notifyOnChangePropertyNames
	        If Not Properties.Exists(notifyOnChangePropertyName) OrElse Not Properties(notifyOnChangePropertyName).HasChanged Then Continue For
	        ' The flag is set only when at least one notify-on-change property exists on the
	        ' object and has changed.
	        se.DataDictionary("ItemStatusUpdated") = "1"
	        Dim p As BusinessProperty = Properties(notifyOnChangePropertyName)
	        Dim newpropValue As String = p.ValueAsString
	        If p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
	            ' Date values are converted with ToServerTime before being turned into text, so
	            ' that the old and new values are expressed on the same server-time basis.
	            newpropValue = Portal.TimeZoneConversion.ToServerTime(p.Name, p.ValueAsDateTime).ToString()
	        End If
	        If newpropValue Is Nothing Then
	            newpropValue = String.Empty
	        End If
	        Dim oldPropValue As String = p.OriginalValue
	        If p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
	            ' The original date value is parsed with Convert.ToDateTime and then converted to
	            ' server time in the same way as the new value.
	            oldPropValue = Portal.TimeZoneConversion.ToServerTime(p.Name, Convert.ToDateTime(p.OriginalValue)).ToString()
	        End If
	        If oldPropValue Is Nothing Then
	            oldPropValue = String.Empty
	        End If
	        ' Formatted text is reduced to plain text and then cut to its first 50 characters.
	        ' Example: a 120-character plain-text value is stored as its first 50 characters,
	        ' while a 30-character value is stored unchanged.
	        se.DataDictionary(notifyOnChangePropertyName) = Left(Nortavex.Controls.FormattedTextConverter.ConvertToPlainText(newpropValue), 50)
	        se.DataDictionary($"{OriginalPropertyValuePrefix}{notifyOnChangePropertyName}") = Left(Nortavex.Controls.FormattedTextConverter.ConvertToPlainText(oldPropValue), 50)
	    Next
	End Sub

	''' <summary>
	''' Adds the "copy link to e-mail" and "copy link to clipboard" actions to a context menu. It
	''' does so only for databound objects with exactly one nonzero selected item ID, and never for
	''' objects in the group checked below.
	''' </summary>
	Private Shared Sub AddCreateLinkActions(ByVal SharedActions As OblaTec.BW2Browser.BusinessObjects.SharedActions, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
	    If boi.Type <> OblaTec.BW2Browser.Infos.BusinessObjectInfo.ObjectType.Databound Then Return
	    If SharedActions.IDs Is Nothing OrElse SharedActions.IDs.Length <> 1 Then Return
	    If SharedActions.IDs(0) = 0 Then Return

	    ' Links
	    If boi.IsInGroup("c62b143b-dfc2-4f64-940b-e64e0906d06c") Then Return
	    Dim BusinessLinksAction As OblaTec.BW2Browser.Tools.MenuItem = SharedActions.MenuItem.FindMenuItem("businessitemlinks")
	    ' If a "businessitemlinks" submenu already exists, the two actions go inside it. Otherwise
	    ' they are appended to the top-level menu after a separator.
	    If BusinessLinksAction Is Nothing Then
	        SharedActions.MenuItem.AddSeparator()
	        SharedActions.AddSharedActionToMenu(SharedActions.MenuItem, "CopyObjectLinkToEmail", "CopyObjectLinkToEmail", "GenLinkSend", "", Nothing, OblaTec.BW2Browser.Infos.ActionInfo.ActionShowInToolbar.No, OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.All)
	        SharedActions.AddSharedActionToMenu(SharedActions.MenuItem, "CopyObjectLinkToClipboard", "CopyObjectLinkToClipboard", "hyperlink", "", Nothing, OblaTec.BW2Browser.Infos.ActionInfo.ActionShowInToolbar.No, OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.All)
	    Else
	        SharedActions.AddSharedActionToMenu(BusinessLinksAction, "CopyObjectLinkToEmail", "CopyObjectLinkToEmail", "GenLinkSend", "", Nothing, OblaTec.BW2Browser.Infos.ActionInfo.ActionShowInToolbar.No, OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.All)
	        SharedActions.AddSharedActionToMenu(BusinessLinksAction, "CopyObjectLinkToClipboard", "CopyObjectLinkToClipboard", "hyperlink", "", Nothing, OblaTec.BW2Browser.Infos.ActionInfo.ActionShowInToolbar.No, OblaTec.BW2Browser.Infos.ActionInfo.ControlActionAvailability.All)
	    End If
	End Sub

	''' <summary>
	''' Delegates to the shared report action service. Its Value is resolved on first use, as with a
	''' Lazy wrapper.
	''' </summary>
	Private Shared Sub AddReportActions(ByVal SharedActions As OblaTec.BW2Browser.BusinessObjects.SharedActions)
	    reportActionService.Value.AddReportAction(SharedActions)
	End Sub

	Private Shared Sub InvokeReportAction(ByVal ItemID As Long, ByVal boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal ActionMenuItem As OblaTec.BW2Browser.BusinessObjects.SharedActions.ActionMenuItem)
	    reportActionService.Value.InvokeReportAction(ItemID, boi, ActionMenuItem)
	End Sub

	''' <summary>
	''' Overridable hook that returns the name of the property holding a salutation for the given
	''' salutation type. The base implementation has no body, so it returns Nothing.
	''' </summary>
	Public Overridable Function GetPersonnelLetterSalutationPropertyName(ByVal salutationType As Nortavex.Business.Common.SalutationType) As String
	End Function

	''' <summary>
	''' Builds a browse filter that excludes IDs already present in the table and optionally ANDs on
	''' an extra restriction. Example: IDs 5 and 7 with restriction "X=1" give "([{IDFIELD}] NOT IN
	''' (5,7))  AND (X=1)". The [{IDFIELD}] token is left as literal text by this method. A Nothing
	''' or empty table with an empty restriction returns "".
	''' </summary>
	Private Shared Function GetBrowseRestriction(ByVal TB As OblaTec.BW2Browser.Tools.Table, ByVal IDColumn As String, ByVal AdditionalRestriction As String) As String
	    Dim RestrictionSQL As String = ""
	    Dim IDList As String = ""

	    If Not IsNothing(TB) Then
	        If TB.RowCount > 0 Then
	            For i As Integer = 0 To TB.RowCount - 1
	                If IDList <> "" Then
	                    IDList = IDList & ","
	                End If
	                ' IDs are concatenated unquoted, so the ID column is expected to hold numeric
	                ' values.
	                IDList = IDList & TB.GetValue(i, IDColumn)
	            Next
	        End If
	    End If

	    If IDList <> "" Then
	        RestrictionSQL = "([{IDFIELD}] NOT IN (" & IDList & ")) "
	    End If

	    If AdditionalRestriction <> "" Then
	        If IDList <> "" Then
	            RestrictionSQL = RestrictionSQL & " AND "
	        End If
	        RestrictionSQL = RestrictionSQL & "(" & AdditionalRestriction & ")"
	    End If

	    Return RestrictionSQL
	End Function

	''' <summary>
	''' Shows a multi-select browse and, for each chosen item, creates a record between that item
	''' and BItem in one database script, then refreshes the grid. CreationType selects the record
	''' kind (1, 2 or 3). Reverse swaps which side is "from" and which is "to".
	''' </summary>
	Private Shared Sub BrowseAndCreateItems(ByVal BItem As BusinessItem, ByVal TG As OblaTec.BW2Browser.Controls.TreeGrid, ByVal BrowseGUID As String, ByVal SQLRestriction As String, ByVal BrowseUnique As Boolean, ByVal TGIDColumn As String, ByVal CreationType As Integer, ByVal Reverse As Boolean, ByVal Properties As System.Collections.Hashtable)
	    Dim Restriction As String = ""
	    ' With BrowseUnique, items already listed in the grid are filtered out of the browse.
	    ' TGIDColumn, when given, overrides the grid's own ID column for that filter.
	    If BrowseUnique Then
	        If TGIDColumn = "" Then
	            Restriction = GetBrowseRestriction(TG.InnerTable, TG.IDColumn, SQLRestriction)
	        Else
	            Restriction = GetBrowseRestriction(TG.InnerTable, TGIDColumn, SQLRestriction)
	        End If
	    Else
	        Restriction = SQLRestriction
	    End If
	    Dim BrowseResult As BW2Browser.Forms.MessageBoxButton
	    Dim OtherIDs As Long() = BItem.BrowseMultiSelect(BrowseGUID, Restriction, "", BrowseResult, Nothing)

	    If Not IsNothing(OtherIDs) Then
	        If OtherIDs.GetUpperBound(0) >= 0 Then
	            Dim OtherItem As BW2Browser.Database.DBScript
	            OtherItem = BItem.Portal.CreateDBScript
	            ' All creations are queued in a single script that begins a transaction and
	            ' commits on Execute, so the selected records are written together.
	            OtherItem.AddBeginTransaction()
	            OtherItem.AddCommitAllTransactionsOnExecute()

	            For i As Integer = 0 To OtherIDs.GetUpperBound(0)
	                Dim IDFrom As Long = OtherIDs(i)
	                Dim IDTo As Long = BItem.ID

	                ' Zero IDs in the selection are skipped.
	                If IDFrom <> 0 Then
	                    If Reverse Then
	                        ' Reverse example: BItem.ID 10 and selected ID 3 normally give From=3,
	                        ' To=10. With Reverse they give From=10, To=3.
	                        IDTo = IDFrom
	                        IDFrom = BItem.ID
	                    End If

	                    Select Case CreationType
	                        Case 1
	                            ' CreationType 1 throws inside the loop, before Execute runs, so
	                            ' the queued script is never executed.
	                            Throw New NotImplementedException("Creating of item relations is not supported. This object is obsolete.")

	                        Case 2
	                            AttributeManager.CreateItemAttribute(BItem, OtherItem, IDFrom, IDTo, Properties)

	                        Case 3
	                            AttributeManager.CreateAttributeValueRange(BItem, OtherItem, IDFrom, IDTo, Properties)
	                    End Select
	                End If
	            Next

	            ' The grid is refreshed only after the script has executed, so it shows the newly
	            ' created rows.
	            OtherItem.Execute()
	            TG.RefreshData()
	        End If
	    End If

	End Sub

	''' <summary>
	''' Calls BrowseAndCreateItems with CreationType 1.
	''' </summary>
	Protected Shared Sub BrowseAndCreateRelations(ByVal BItem As BusinessItem, ByVal TG As TreeGrid, ByVal BrowseGUID As String, ByVal SQLRestriction As String, Optional ByVal BrowseUnique As Boolean = True, Optional ByVal TGIDColumn As String = "", Optional ByVal Reverse As Boolean = False, Optional ByVal Properties As System.Collections.Hashtable = Nothing)
	    BrowseAndCreateItems(BItem, TG, BrowseGUID, SQLRestriction, BrowseUnique, TGIDColumn, 1, Reverse, Properties)
	End Sub

	''' <summary>
	''' Calls BrowseAndCreateItems with CreationType 2, creating item attributes through
	''' AttributeManager.
	''' </summary>
	Protected Sub BrowseAndCreateItemAttributes(ByVal BItem As BusinessItem, ByVal TG As TreeGrid, ByVal BrowseGUID As String, ByVal SQLRestriction As String, Optional ByVal BrowseUnique As Boolean = True, Optional ByVal TGIDColumn As String = "", Optional ByVal Reverse As Boolean = False, Optional ByVal Properties As System.Collections.Hashtable = Nothing)
	    BrowseAndCreateItems(BItem, TG, BrowseGUID, SQLRestriction, BrowseUnique, TGIDColumn, 2, Reverse, Properties)
	End Sub

	''' <summary>
	''' Calls BrowseAndCreateItems with CreationType 3, creating attribute value ranges through
	''' AttributeManager.
	''' </summary>
	Protected Sub BrowseAndCreateAttributeValueRanges(ByVal BItem As BusinessItem, ByVal TG As TreeGrid, ByVal BrowseGUID As String, ByVal SQLRestriction As String, Optional ByVal BrowseUnique As Boolean = True, Optional ByVal TGIDColumn As String = "", Optional ByVal Reverse As Boolean = False, Optional ByVal Properties As System.Collections.Hashtable = Nothing)
	    BrowseAndCreateItems(BItem, TG, BrowseGUID, SQLRestriction, BrowseUnique, TGIDColumn, 3, Reverse, Properties)
	End Sub

	''' <summary>
	''' Sets up UI and read-only state for one vocabulary-backed text group. The ID property is
	''' named "&lt;prefix&gt;_Referenced_&lt;reference&gt;_ID", for example
	''' "Caption2_Referenced_Caption_ID". Nothing is changed unless that property exists and has a
	''' browse GUID.
	''' </summary>
	Private Sub CheckVocabularyField(ByVal PropNamePrefix As String, ByVal ReferenceName As String)
	    Dim PropName As String
	    Dim VocabularyIDProp As String
	    Dim Ctrl As BW2Browser.Forms.Control
	    Dim VocaActivated As Boolean

	    VocabularyIDProp = PropNamePrefix & "_Referenced_" & ReferenceName & "_ID"
	    If Properties.Exists(VocabularyIDProp) Then
	        If Properties(VocabularyIDProp).BrowseGUID <> "" Then
	            ' Check activation flag
	            VocaActivated = OblaTec.BusinessSuite.Catalogs.Vocabulary.IsActivated(Me)

	            ' Find vocabulary field
	            Ctrl = Properties(VocabularyIDProp).FindControl()
	            ' When vocabulary is active, the ID picker is shown and the free-text
	            ' "InputCurrCaption" control is hidden. When it is inactive, the reverse applies.
	            ' Both changes happen only if the ID control is found.
	            If Not IsNothing(Ctrl) Then
	                ' Show vocabulary ID field
	                Ctrl.Visible = VocaActivated

	                ' Show current caption/description field
	                Ctrl = Host.Control("InputCurrCaption")
	                If Not IsNothing(Ctrl) Then
	                    Ctrl.Visible = Not VocaActivated
	                End If
	            End If

	            ' Activate/deactivate the translated texts
	            PropName = PropNamePrefix & "_" & ReferenceName
	            ' Assumes the five numbered text properties "<prefix>_<reference>01" through "05"
	            ' exist whenever the referenced ID property does. They are read-only while
	            ' vocabulary is active because their values then come from the vocabulary entry.
	            Properties(PropName & "01").ReadOnly = VocaActivated
	            Properties(PropName & "02").ReadOnly = VocaActivated
	            Properties(PropName & "03").ReadOnly = VocaActivated
	            Properties(PropName & "04").ReadOnly = VocaActivated
	            Properties(PropName & "05").ReadOnly = VocaActivated
	        End If
	    End If

	End Sub

	''' <summary>
	''' Applies CheckVocabularyField to the four caption and description text groups. It needs a
	''' Host, since it sets control visibility. Any exception is logged and not rethrown, so form
	''' setup continues.
	''' </summary>
	Protected Sub CheckVocabularyFields()
	    Try
	        If Not IsNothing(Host) AndAlso OblaTec.BusinessSuite.Catalogs.Vocabulary.IsVocabularyRelatedItem(Portal, BusinessObject.ID) Then
	            CheckVocabularyField("Caption", "Caption")
	            CheckVocabularyField("Caption2", "Caption")
	            CheckVocabularyField("Description", "Description")
	            CheckVocabularyField("Description2", "Description")
	        End If
	    Catch ex As Exception
	        Portal.Trace.Log(ex, Me)
	    End Try

	End Sub

	''' <summary>
	''' Copies the five numbered texts of the selected vocabulary entry into the item's matching
	''' properties when the referenced ID property changes. An ID of 0 blanks all five texts.
	''' </summary>
	Protected Sub ChangeVocabularyValues(ByVal Prop As BusinessProperty)
	    Dim PropName As String
	    Dim CaptionProp As String
	    Dim VocabularyID As Long
	    Dim TB As BW2Browser.Tools.Table
	    Dim PropFieldName As String

	    Try
	        If OblaTec.BusinessSuite.Catalogs.Vocabulary.IsVocabularyRelatedItem(Portal, BusinessObject.ID) Then
	            ' Check activation flag
	            If OblaTec.BusinessSuite.Catalogs.Vocabulary.IsActivated(Me) Then
	                ' Remember value
	                VocabularyID = CLng(Prop.Value)

	                ' Create the property name
	                PropName = Prop.Name.Substring(0, Prop.Name.IndexOf("_"))

	                ' Create the property fieldname
	                PropFieldName = Prop.Name.Substring(Prop.Name.IndexOf("_Referenced_") + 12, Prop.Name.IndexOf("_ID") - Prop.Name.IndexOf("_Referenced_") - 12)

	                ' Create the caption property fieldname for PropName
	                CaptionProp = PropName & "_" & PropFieldName

	                If VocabularyID = 0 Then
	                    ' No vocabulary needed => blank all captions
	                    Properties(CaptionProp & "01").ManagedValue = ""
	                    Properties(CaptionProp & "02").ManagedValue = ""
	                    Properties(CaptionProp & "03").ManagedValue = ""
	                    Properties(CaptionProp & "04").ManagedValue = ""
	                    Properties(CaptionProp & "05").ManagedValue = ""
	                Else
	                    ' The case-insensitive match on "caption" chooses terpCaptions. Any other
	                    ' field name uses terpDescriptions. Row 0 of the lookup is read directly.
	                    If String.Compare(PropFieldName, "caption", True) = 0 Then
                            ' Get caption values
                            TB = GetTable("SELECT * FROM terpCaptions WHERE Caption_ID = " & VocabularyID)
                            Properties(CaptionProp + "01").ManagedValue = CStr(TB.GetValue(0, "Caption_Caption01"))
	                        Properties(CaptionProp & "02").ManagedValue = CStr(TB.GetValue(0, "Caption_Caption02"))
	                        Properties(CaptionProp & "03").ManagedValue = CStr(TB.GetValue(0, "Caption_Caption03"))
	                        Properties(CaptionProp & "04").ManagedValue = CStr(TB.GetValue(0, "Caption_Caption04"))
	                        Properties(CaptionProp & "05").ManagedValue = CStr(TB.GetValue(0, "Caption_Caption05"))
	                    Else
	                        ' Get description values
	                        TB = GetTable("SELECT * FROM terpDescriptions WHERE Description_ID = " & VocabularyID)
	                        Properties(CaptionProp & "01").ManagedValue = CStr(TB.GetValue(0, "Description_Description01"))
	                        Properties(CaptionProp & "02").ManagedValue = CStr(TB.GetValue(0, "Description_Description02"))
	                        Properties(CaptionProp & "03").ManagedValue = CStr(TB.GetValue(0, "Description_Description03"))
	                        Properties(CaptionProp & "04").ManagedValue = CStr(TB.GetValue(0, "Description_Description04"))
	                        Properties(CaptionProp & "05").ManagedValue = CStr(TB.GetValue(0, "Description_Description05"))
	                    End If
	                End If
	            End If
	        End If
	    Catch ex As Exception
	        ' Failures are logged rather than raised, so a bad vocabulary reference leaves the
	        ' properties as they were without interrupting the edit.
	        Portal.Trace.Log(ex, Me)
	    End Try
	End Sub

	''' <summary>
	''' Callable actions that fill one text group from a chosen text block. Each passes the property
	''' prefix that takes the place of "Caption_Caption" or "Description_Description" in column
	''' names.
	''' </summary>
	<OblaTec.BW2Browser.BusinessObjects.CallableAction()>
	Public Sub ReplaceTextWithTextBlockCaptions()
	    ReplaceTextWithTextBlock("Caption_Caption")
	End Sub

	<OblaTec.BW2Browser.BusinessObjects.CallableAction()>
	Public Sub ReplaceTextWithTextBlockCaptions2()
	    ReplaceTextWithTextBlock("Caption2_Caption")
	End Sub

	<OblaTec.BW2Browser.BusinessObjects.CallableAction()>
	Public Sub ReplaceTextWithTextBlockDescriptions()
	    ReplaceTextWithTextBlock("Description_Description", True)
	End Sub

	<OblaTec.BW2Browser.BusinessObjects.CallableAction()>
	Public Sub ReplaceTextWithTextBlockDescriptions2()
	    ReplaceTextWithTextBlock("Description2_Description", True)
	End Sub

	''' <summary>
	''' Lets the user pick a text block and copies its string columns into the properties that share
	''' its numbered suffix. The browse GUID comes from a registry entry and must name an existing
	''' business object group. Otherwise the method exits without doing anything.
	''' </summary>
	Private Sub ReplaceTextWithTextBlock(ByVal PropPrefix As String, Optional ByVal IsDescription As Boolean = False)
	    Dim BlockBrowseGUID As String
	    Dim BlockID As Long
	    Dim BrowseCaption As BW2Browser.Forms.MessageBoxButton
	    Dim TableName As String = "Caption"
	    Dim SQL As String
	    Dim TB As BW2Browser.Tools.Table
	    Dim PropName As String

	    BlockBrowseGUID = Portal.RegistryEntry("34a0592f-ed05-4903-9b21-5357b2d42409")
	    If BlockBrowseGUID = "" Then Exit Sub
	    If Not Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(BlockBrowseGUID) Then Exit Sub

	    BlockID = Browse(BlockBrowseGUID, 0, "", "", BrowseCaption)
	    ' Any result other than OK is treated as cancel.
	    If BrowseCaption <> BW2Browser.Forms.MessageBoxButton.OK Then Exit Sub

	    If IsDescription Then
	        TableName = "Description"
	        SQL = "SELECT * FROM terpDescriptions WHERE Description_ID=" & BlockID
	    Else
	        SQL = "SELECT * FROM terpCaptions WHERE Caption_ID=" & BlockID
	    End If

	    TB = GetTable(SQL)
	    ' An ID with no matching row leaves every property untouched.
	    If TB.RowCount <= 0 Then Exit Sub

	    For ColIdx = 0 To TB.Columns.Count - 1
	        With TB.Columns.Column(ColIdx)
	            ' Only string columns containing "_Caption" or "_Description" are used, which
	            ' excludes ID columns such as Caption_ID.
	            If InStr(.Name, "_" & TableName) > 0 AndAlso .DataType = OblaTec.BW2Global.DataTypeEnum.tString Then
	                ' The name is rewritten case-insensitively. Example: column
	                ' "Caption_Caption03" with prefix "Caption2_Caption" gives
	                ' "Caption2_Caption03". Columns whose rewritten name is not an existing
	                ' property are skipped.
	                PropName = Replace(.Name, TableName & "_" & TableName, PropPrefix, 1, -1, CompareMethod.Text)
	                If Properties.Exists(PropName) Then
	                    Properties(PropName).ManagedValue = TB.GetValue(0, ColIdx)
	                End If
	            End If
	        End With
	    Next

	End Sub

End Class
