' CaseBase is the business object for cases. On creation it pulls defaults from the calling
' context and links sub-cases to a top-level case. It stamps or clears the close date when the
' status changes, and builds the property-change menus. A delete of a case in the recycle-bin
' group becomes a flagged UPDATE plus a server event, not a row removal. OnDeleteItem runs once
' per item and checks deletability through AssertDeleteAllowed. It keeps the checked ids in the
' caller's CustomData so that a multi-selection is validated in one query. RestoreFromRecycleBin
' clears the four columns that the delete sets, and IsDeletedToRecycleBin and
' WasDeletedToRecycleBin read that same flag.
Imports System.Web
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex.Business

Namespace Cases
Public Class CaseBase
    Inherits OblaTec.BusinessSuite.BusinessSuiteBase

    <CallableAction(CallableActionMode.None)>
    Public Sub RestoreFromRecycleBin()
       Silent = True
       ' Resets the flag, date, user and reason that the UPDATE in OnDeleteItem writes, so the
       ' case no longer counts as being in the recycle bin.
       Me.Properties("Case_RecycleBin").Value = False
       Me.Properties("Case_RecycleBinDate").Value = Nothing
       Me.Properties("Case_RecycleBin_User_ID").Value = Nothing
       Me.Properties("Case_RecycleBin_DeleteReason").Value = Nothing
   End Sub

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Defaults are applied only to unsaved items (ID 0), so reopening an existing case never
        ' overwrites its stored links.
        If Me.ID = 0 Then
            Me.Properties("Case_Project_ID").Value = Nothing
            ' Each string is a semicolon-separated list of candidate context keys that may supply
            ' the default for the given property.
            TrySetDefaultValue("Account_ID;Activity_Account_ID;Case_Account_ID", Me.Properties("Case_Account_ID"))
            TrySetDefaultValue("AccountContact_ID;Activity_AccountContact_ID;Case_AccountContact_ID", Me.Properties("Case_AccountContact_ID"))
            TrySetDefaultValue("Project_ID;ProjectTask_Project_ID;Activity_Project_ID;Case_Project_ID", Me.Properties("Case_Project_ID"))
            TrySetDefaultValue("ProjectTask_ID;Activity_ProjectTask_ID;Case_ProjectTask_ID", Me.Properties("Case_ProjectTask_ID"))
            TrySetDefaultValue("Product_ID;Activity_Product_ID;Case_Product_ID", Me.Properties("Case_Product_ID"))
            TrySetDefaultValue("ProductVariant_ID;Activity_ProductVariant_ID;Case_ProductVariant_ID", Me.Properties("Case_ProductVariant_ID"))
            TrySetDefaultValue("Case_ProductVersion", Me.Properties("Case_ProductVersion"))
            TrySetDefaultValue("Account_ID:AccountContact_ID;Company_ID;CompanySite_ID;Project_ID;ProjectTask_ID;Service_ID;Activity_ID;Case_ID;Discussion_ID;Document_ID;Note_ID;Warehouse_ID;WarehousePlaceItem_ID;SalesDocument_ID;PurchaseDocument_ID;Product_ID;ProductVariant_ID;FinancialDocument_ID;Wiki_ID;ItemWiki_ID", Me.Properties("Case_Item_ID"))
            TrySetDefaultValue("Activity_Subject;Discussion_Subject", Me.Properties("Case_Subject"))
            TrySetDefaultValue("Activity_DateStart;Discussion_Date", Me.Properties("Case_ReportedDate"))
            ' Sub-cases all point at one top-level case, never at a chain. A parent 15 with
            ' Case_Case_ID 0 gives the new case 15. A parent 20 whose Case_Case_ID is 15 also
            ' gives 15.
            If Parent.Properties.Exists("Case_ID") Then
                ' CLng turns Nothing into 0, so a parent without a stored top-level case is
                ' treated as the top itself.
                If CLng(Parent.Properties("Case_Case_ID").Value) = 0 Then
                    Me.Properties("Case_Case_ID").Value = Parent.Properties("Case_ID").Value
                Else
                    Me.Properties("Case_Case_ID").Value = Parent.Properties("Case_Case_ID").Value
                End If
            End If
        End If
        ' Runs for new and existing cases alike. It narrows the variant lookup to active variants
        ' whose product allows cases. COALESCE lets a base product match itself when
        ' ProductVariant_Product_ID is empty.
        Dim bp As BusinessProperty
        bp = Me.Properties("RuntimePV_Case_ProductVariant_ID")
        bp.UserValidationRuleSQL &= " AND " + "EXISTS (SELECT Product_ID FROM terpProducts WHERE Product_AllowCases=1 AND ProductVariant_Active<>0 AND Product_ID=COALESCE(ProductVariant_Product_ID,ProductVariant_ID))"
    End Sub

    Protected Overrides Sub OnLayout()
        ' Errors from the information bar are logged and swallowed, so a bad Case_Item_ID never
        ' stops the base layout from running.
        Try
            Me.DisplayInformationBar(CLng(Me.Properties("Case_Item_ID").Value), 0)
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
        MyBase.OnLayout()
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        ' Only a status change touches the close date. Moving to the completed status stamps the
        ' current time, and any other status, including reopening, clears it.
        If sender.Name = "Case_Status_Dimension_ID" Then
            ' Stores the status back as a Long so later comparisons and saves see a numeric id.
            Me.Properties("Case_Status_Dimension_ID").Value = CLng(sender.Value)
            ' GetStatusCompletedGUID returns Nothing unless a derived class overrides it.
            If Me.Portal.GetItemGUIDbyID(CLng(sender.Value)) = GetStatusCompletedGUID() Then
                Me.Properties("Case_CloseDate").ManagedValue = DateTime.Now
            Else
                Me.Properties("Case_CloseDate").ManagedValue = Nothing
            End If
        End If
        MyBase.OnPropertyChanged(sender, OldValue)
    End Sub


    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)

        ' When a restore entry exists, every other child entry is removed and the method stops,
        ' leaving restore as the only action offered.
        If Not sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin") Is Nothing Then
            Dim menuItemResores As Tools.MenuItem
            menuItemResores = sharedactions.MenuItem.FindMenuItem("RestoreFromRecycleBin")
            For Each childItem As Tools.MenuItem In sharedactions.MenuItem.GetChildren()
                If Not childItem Is menuItemResores Then
                    childItem.Remove()
                End If
            Next
            Exit Sub
        End If


        Dim menuItemPropertyChange As Tools.MenuItem
        If sharedactions.MenuItem.KeyExists("propertychange") Then

            menuItemPropertyChange = sharedactions.MenuItem.Item("propertychange")
            ' With more than one item selected, the list leaves out assignment, type and status,
            ' offering only links, priority and flag.
            If (sharedactions.GetSelectedBusinessObjectInfos.Length > 1) Then

                Dim propertiesToChange As Tools.PropertyChangeActionInfo() = {
                New Tools.PropertyChangeActionInfo("Case_Account_ID"),
                New Tools.PropertyChangeActionInfo("Case_AccountContact_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None, True),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Project_ID"),
                New Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Product_ID"),
                New Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                New Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None)
                }

                sharedactions.AddPropertyChangeActions(menuItemPropertyChange, ItemID, boi, propertiesToChange)
            Else
                Dim propertiesToChange As Tools.PropertyChangeActionInfo() = {
                New Tools.PropertyChangeActionInfo("Case_Account_ID"),
                New Tools.PropertyChangeActionInfo("Case_AccountContact_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None, True),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Project_ID"),
                New Tools.PropertyChangeActionInfo("Case_ProjectTask_ID"),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Product_ID"),
                New Tools.PropertyChangeActionInfo("Case_ProductVariant_ID"),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_AssignedTo_Personnel_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                New Tools.PropertyChangeActionInfo("Case_AssignedTo_Team_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Type_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                New Tools.PropertyChangeActionInfo("Case_Status_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.LoadFromCache),
                New Tools.PropertyChangeActionInfo(),
                New Tools.PropertyChangeActionInfo("Case_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                New Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None)
                }

                sharedactions.AddPropertyChangeActions(menuItemPropertyChange, ItemID, boi, propertiesToChange)
            End If
        End If
        ' The reduced menu offers only reported priority and flag.
        If sharedactions.MenuItem.KeyExists("propertychangereduced") Then
            menuItemPropertyChange = sharedactions.MenuItem.Item("propertychangereduced")
            Dim propertiesToChange As Tools.PropertyChangeActionInfo() = {
                New Tools.PropertyChangeActionInfo("Case_Reported_Priority_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None),
                New Tools.PropertyChangeActionInfo("Case_Flag_Dimension_ID", Tools.PropertyChangeActionInfo.ExpansionMode.None)
            }

            sharedactions.AddPropertyChangeActions(menuItemPropertyChange, ItemID, boi, propertiesToChange)
        End If
    End Sub

    Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As Infos.BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)

        ' Unchecked, hard and forced deletes skip all recycle-bin handling below.
        If DeleteInfo.IsDeletingUnchecked OrElse DeleteInfo.HardDelete OrElse DeleteInfo.IsForceDelete(ItemID) Then
            Return
        End If

        'check, if we should fake the item deletion
        If BOI.IsInGroup("7fb4d7ea-de70-4060-a5fb-ff3abe7071a4") = False Then
            Return
        End If

        ' A case already flagged in the recycle bin gets none of the recycle-bin steps again.
        If CBool(DeleteInfo.Portal.GetSQLValue("SELECT Case_RecycleBin FROM terpCases WHERE Case_ID=" & ItemID)) Then
            Return
        End If


        Dim lReason As String
        Dim sSQL As String
        Dim info As ServerEventInfo

        ' Caller info is present when the delete comes from an action. Its CustomData carries the
        ' checked ids from one item's call to the next within the same action.
        Dim calledInfo = DirectCast(DeleteInfo.CustomItem("ActionCallerInfo"), BusinessObjects.ActionCallerInfo)
        If calledInfo IsNot Nothing Then
            Dim toValidate = New List(Of Long)
            Dim validatedIdsFromDeleteInfo = DirectCast(calledInfo.CustomData("CaseBaseDeleteValidatedIds"), List(Of Long))
            If validatedIdsFromDeleteInfo IsNot Nothing Then
                ' A stored list means an earlier call already validated the whole selection. This
                ' id must be in it, or the selection and the delete calls disagree.
                If validatedIdsFromDeleteInfo.Contains(ItemID) = False Then
                    Throw New InvalidOperationException(String.Format("Case id {0} is not found in the list of validated ids, although the list is stored in the action info", ItemID))
                End If
            Else
                ' From a grid, all selected ids are checked in one query on the first call, and
                ' ItemID must be among them.
                If TypeOf calledInfo.CallingObject Is OblaTec.BW2Browser.Controls.TreeGrid Then
                    Dim grid = DirectCast(calledInfo.CallingObject, OblaTec.BW2Browser.Controls.TreeGrid)
                    toValidate.AddRange(grid.GetSelectedIDs())
                    If toValidate.Contains(ItemID) = False Then
                        Throw New InvalidOperationException(String.Format("Case document id {0} is not found in the list of ids to check provided by the grid", ItemID))
                    End If
                Else
                    toValidate.Add(ItemID)
                End If
            End If

            If toValidate.Count > 0 Then
                Dim cannotDeleteReason = CaseBase.AssertDeleteAllowed(BOI, toValidate.ToArray())
                If cannotDeleteReason IsNot Nothing Then
                    calledInfo.MultiActionAnswer = MessageBoxButton.Yes
                    Throw New BW2CancelledException(cannotDeleteReason)
                Else
                    ' Stores the checked list so the following items of the same selection skip
                    ' AssertDeleteAllowed.
                    calledInfo.CustomData("CaseBaseDeleteValidatedIds") = toValidate
                End If
            End If
        Else
            ' Without caller info there is no shared state, so the single item is checked alone
            ' and the refusal is shown in a message box before cancelling.
            Dim toValidate = New List(Of Long)
            toValidate.Add(ItemID)
            Dim cannotDeleteReason = CaseBase.AssertDeleteAllowed(BOI, toValidate.ToArray())
            If cannotDeleteReason IsNot Nothing Then
                DeleteInfo.Portal.Application.StartItem.MsgBox(cannotDeleteReason)
                Throw New BW2CancelledException(cannotDeleteReason)
            End If
        End If

        lReason = DeleteInfo.GetDeleteReason
        DeleteInfo.OwnerItemID = ItemID
        DeleteInfo.OwnerBusinessObjectID = BOI.ID
        ' The "RecyleBin.<id>" key marks this item in DeleteInfo as moved to the recycle bin.
        DeleteInfo.CustomItem("RecyleBin." & ItemID) = True
        DeleteInfo.DeleteLater(ItemID, BOI.ID)
        ' For ItemID 42 and user 7 this builds "UPDATE terpCases SET
        ' Case_RecycleBin=1,Case_RecycleBinDate=getdate(),Case_RecycleBin_User_ID=7,Case_RecycleBin_DeleteReason=<CDBStr
        ' of reason> WHERE Case_ID=42".
        sSQL = "UPDATE terpCases SET Case_RecycleBin=1"

        sSQL &= ",Case_RecycleBinDate=getdate()"
        sSQL &= ",Case_RecycleBin_User_ID=" & BOI.Portal.User.ID
        sSQL &= ",Case_RecycleBin_DeleteReason=" & CDBStr(lReason)

        sSQL &= " WHERE Case_ID=" & ItemID

        ' The UPDATE is queued on DeleteInfo's script rather than run here, so it executes
        ' together with the rest of the delete.
        DeleteInfo.AdditionalDBScript.AddSQL(sSQL)

        DeleteInfo.AdditionalDBScript.AddWriteMutation(CStr(ItemID), BOI.ID)

        info = New ServerEventInfo(ServerEventEnum.DeleteEvent, ItemID, BOI.ID, BOI.Portal.User.ID, Long.MaxValue, String.Empty, String.Empty)
        ' Attaches the item's assignment details so listeners of the delete event receive them.
        info.DataDictionary = GetItemAssignmentEventDetailsOnDelete(BOI.Portal, ItemID, BOI.ID)

        BOI.Portal.PostServerEvent(DeleteInfo.AdditionalDBScript, info, ServerEventContext.TargetType.All)

    End Sub


    Public Shared Sub OnPostServerDeleteEvent(ByVal se As BusinessObjects.BusinessItem.PostServerEventStructure)
        ' Marks the posted delete event with ItemDeletedFromRecycleBinEventKey = "1" before
        ' handing it on to the base class handler.
        se.DataDictionary(ItemDeletedFromRecycleBinEventKey) = "1"
        Tools.ReflectionInfo.InvokeBaseClass()
    End Sub

    ''' <summary>
    ''' Returns Nothing when deletion is allowed, or the reason key otherwise. Only the
    ''' support-request object is checked; every other object passes. For ids {5, 9} the query
    ''' filters on "Case_ID IN (5,9)". Any of them with a delivery-note sales document yields
    ''' "CaseWithItemsSelected", and an empty array cancels.
    ''' </summary>
    Private Shared Function AssertDeleteAllowed(ByVal boi As Infos.BusinessObjectInfo, ByVal idsToCheck As Long()) As String
        Dim result As String = Nothing
        If (boi.ID = Constants.CustomerServices.Objects.SupportRequest.Id) Then
            If idsToCheck.Count > 0 Then
                Dim canboDeleted = boi.Portal.GetTableNoCacheUpdate("SELECT 1 FROM terpCases WHERE Case_ID IN (" & String.Join(",", idsToCheck) & ") AND NOT Case_DeliveryNote_SalesDocument_ID IS NULL").RowCount > 0
                If canboDeleted Then
                    result = "CaseWithItemsSelected"
                End If
            Else
                Throw New BW2CancelledException("Failed to check, if documents can be deleted. At least one document should be selected")
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' The empty body returns Nothing; derived case types supply the real status GUID.
    ''' </summary>
    Public Overridable Function GetStatusCompletedGUID() As String

    End Function

    Public Overridable Function GetStatusInProgressGUID() As String

    End Function

    ''' <summary>
    ''' Reads the current, possibly unsaved flag. WasDeletedToRecycleBin reads the original value,
    ''' so the two can differ after RestoreFromRecycleBin or a pending delete.
    ''' </summary>
    Public Overrides Function IsDeletedToRecycleBin() As Boolean
        Return Properties("Case_RecycleBin").ValueAsBoolean
    End Function

    Public Overrides Function WasDeletedToRecycleBin() As Boolean
        Return CBool(Properties("Case_RecycleBin").OriginalValue)
    End Function

End Class
End Namespace
