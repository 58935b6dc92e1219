' Adds purchase behaviour on top of the shared sales/purchase document base. It warns when a
' supplier document number is reused, keeps the company site and warehouse in step, recalculates
' the due date, and sets validation SQL filters for lookup properties. Status actions set both the
' status and edit-status dimensions, refresh read-only state and save. While the site and
' warehouse handlers write to each other, the m_RelatedPropertyChange flag stops each change from
' being echoed back. Status IDs come from the nested DocumentStatus class, which resolves its GUID
' constants to item IDs once and then reuses them.
Imports OblaTec.BusinessSuite.Documents
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.BW2GlobalModule
Imports Nortavex
Imports Nortavex.Business.Finance.Clearing
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Finance.PaymentOrders


Namespace Purchase.Documents
Public Class DocumentBase : Inherits SalesPurchaseBase.Documents.DocumentBase

    ''' <summary>
    ''' Only a change to the account or the number triggers the duplicate check. The result is a
    ''' message only: the value is kept and nothing is cancelled. Numbers whose content type is a
    ''' managed value are skipped.
    ''' </summary>
    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
        MyBase.OnSyncUIState(reason)

        If reason IsNot Nothing Then
            Select Case reason.Name
                Case "PurchaseDocument_Account_ID", "PurchaseDocument_Number"
                    ' The count excludes this document's own ID, so a saved document never matches
                    ' itself, and it ignores rows whose edit status is Deleted. Only documents of
                    ' the same business object are compared. Example: if account 17 already has
                    ' number R-100 on another live document, the count is 1 and the message shows.
                    If Not Properties("PurchaseDocument_Account_ID").IsEmpty _
                    AndAlso Properties("PurchaseDocument_Number").ContentType <> PropertyInfo.ContentType.ctManagedValue _
                    AndAlso Not Properties("PurchaseDocument_Number").IsEmpty _
                    AndAlso CInt(GetSQLValue("SELECT COUNT(*) FROM terpPurchaseDocuments" & _
                        " WHERE PurchaseDocument_ID <> " & ID & _
                        " AND PurchaseDocument_BOID=" & BusinessObject.ID & _
                        " AND PurchaseDocument_Account_ID=" & CLng(Properties("PurchaseDocument_Account_ID").Value) & _
                        " AND PurchaseDocument_Number=" & CDBStr(CStr(Properties("PurchaseDocument_Number").Value)) & _
                        " AND PurchaseDocument_Edit_Status_Dimension_ID <> " & SalesPurchaseBase.DocumentEditStatus.ID.Deleted)) > 0 Then
                        MsgBox("DocumentNumberAlreadyExists", "Prime")
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Set to True while one of the site or warehouse handlers writes the other property, so the
    ''' OnPropertyChanged call that results returns without writing back.
    ''' </summary>
    Private m_RelatedPropertyChange As Boolean = False


    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            ' A date change recomputes the due date; a payment condition change calls SetDateDue
            ' with True.
            Case "PurchaseDocument_Date"
                SetDateDue()
            Case "PurchaseDocument_PaymentCondition_ID"
                SetDateDue(True)
            Case "PurchaseDocument_CompanySite_ID"
                ' Choosing a site selects the first cached warehouse whose
                ' Warehouse_CompanySite_ID matches it. This only happens when the warehouse is
                ' editable and has a find control. Clearing the site sets the warehouse to 0. If
                ' no cached warehouse belongs to the site, the warehouse keeps its value.
                If Not m_RelatedPropertyChange Then
                    Dim propertyWarehouse As BusinessProperty = Properties("PurchaseDocument_Warehouse_ID")
                    If Not propertyWarehouse.ReadOnly AndAlso propertyWarehouse.FindControl IsNot Nothing Then
                        ' The old flag value is saved and restored in Finally, so both Exit Sub
                        ' paths inside the Try still reset it.
                        Dim oldRelatedPropertyChange = m_RelatedPropertyChange
                        m_RelatedPropertyChange = True
                        Try
                            If sender.IsEmpty Then
                                propertyWarehouse.Value = 0
                                Exit Sub
                            End If
                            For Each cachedId As Long In Portal.Cache.GetCachedIDs(propertyWarehouse.BrowseGUID)
                                If Portal.Cache.GetItemID(cachedId, "[{Warehouse_CompanySite_ID}]") = CLng(sender.Value) Then
                                    propertyWarehouse.Value = cachedId
                                    Exit Sub
                                End If
                            Next
                        Finally
                            m_RelatedPropertyChange = oldRelatedPropertyChange
                        End Try
                    End If
                End If

            Case "PurchaseDocument_Warehouse_ID"
                If Not m_RelatedPropertyChange Then
                    ' The site property name is derived from the sender's name, so
                    ' PurchaseDocument_Warehouse_ID maps to PurchaseDocument_CompanySite_ID. If
                    ' FindProperty returns Nothing, the property is read-only or the warehouse is
                    ' empty, the site is left untouched.
                    Dim relatedPropertyName As String = Replace(sender.Name, "_Warehouse_ID", "_CompanySite_ID")
                    Dim propertyCustomerAcceptance As BusinessProperty = FindProperty(relatedPropertyName)
                    If propertyCustomerAcceptance IsNot Nothing AndAlso Not propertyCustomerAcceptance.ReadOnly AndAlso Not sender.IsEmpty Then
                        Dim oldRelatedPropertyChange = m_RelatedPropertyChange
                        m_RelatedPropertyChange = True
                        Try
                            ' Sets the site to the warehouse's Warehouse_CompanySite_ID as read
                            ' from the cache.
                            propertyCustomerAcceptance.Value = GetItemIDByCache(CLng(sender.Value), "[{Warehouse_CompanySite_ID}]")
                        Finally
                            m_RelatedPropertyChange = oldRelatedPropertyChange
                        End Try
                    End If
                End If

        End Select
    End Sub

    Protected Overrides Sub SetDefaultValues()
        MyBase.SetDefaultValues()

        ' Runs after the base defaults have been applied, so the due date is computed from
        ' whatever values they set.
        SetDateDue()
    End Sub

    ''' <summary>
    ''' Restricts which records each lookup property accepts. Companies must be active and allowed
    ''' for the Creditors role.
    ''' </summary>
    Protected Overrides Sub SetUserValidationRulesSQL()
        MyBase.SetUserValidationRulesSQL()
        Properties(Prefix & "Document_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Creditors)}]) AND Company_Active = 1"
        Dim propCompany = Prefix + "Document_Company_ID"
        ' When no company is chosen, the placeholder is 0 and sites of any company pass. Otherwise
        ' the site must belong to that company. In both cases the site must also be allowed for
        ' Creditors and belong to an active company.
        Properties(Prefix & "Document_CompanySite_ID").UserValidationRuleSQL = "([{" & propCompany & "}]=0 OR CompanySite_Company_ID = [{" & propCompany & "}])" + _
            " AND ([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Creditors)}])" + _
            " AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
        ' A registry boolean switches the account filter. When it is False, the rule starts with
        ' 0=0 and every account passes. When it is True, CInt gives -1, so -1=0 fails and only
        ' accounts with the purchase status given by the GUID pass.
        Properties("PurchaseDocument_Account_ID").UserValidationRuleSQL = _
            "(" & CInt(Portal.RegistryEntryBoolean("b6aae719-c1a2-4198-9294-613c3891b45e")) _
             & "=0 OR Account_Purchase_Status_Dimension_ID=[{GetItemIDByGuid(1ac97fcc-6036-4352-8227-0ba6710fb8f4)}])"
        ' Tax codes must be active and have the tax type given by the GUID. If their company
        ' relation filter is on, they also need a security-setting row that links them to the
        ' document's company.
        Properties("PurchaseDocument_Taxcode_ID").UserValidationRuleSQL = "Taxcode_TaxType_Dimension_ID = [{GetItemIDByGuid(c4c33a16-8ff9-4ad8-a424-e76b7c519f86)}]" & _
                                                                    " AND (Taxcode_CompanyRelationFilterActive=0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Taxcode_ID AND ItemSecuritySetting_BOID = [{GetItemIDByGuid(cb143c50-ef3d-4b04-aafa-86d00e311519)}] AND ItemSecuritySetting_Related_Item_ID = 0[{PurchaseDocument_Company_ID}])) AND Taxcode_Active=1"
    End Sub

    Protected Overrides Sub SetAutoNumberFilter()
        MyBase.SetAutoNumberFilter()
        Properties("Runtime_AutoNumberFilter").ManagedValue = "PurchaseDocument_Number_Div"
    End Sub

    ''' <summary>
    ''' Adds the SetTargetDeliveryDate menu entry to the positions grid's context menu. This needs
    ''' the grid to be editable, or target dates to stay editable after release, and the click must
    ''' be on a valid row. The base handler always runs afterwards, whatever was added.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
        If sender.Name = "TGPositions" AndAlso TypeOf e Is BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
            Dim tg As BW2Browser.Controls.TreeGrid = CType(sender, BW2Browser.Controls.TreeGrid)
            If Not tg.ReadOnly OrElse TargetDateEditableAfterRelease() Then
                Dim tgShowPopupMenu As BW2Browser.Controls.TreeGrid.OnShowPopupMenu = CType(e, BW2Browser.Controls.TreeGrid.OnShowPopupMenu)
                ' A row index outside 0 to RowCount-1 adds no entry.
                If tgShowPopupMenu.RowIndex > -1 AndAlso tgShowPopupMenu.RowIndex < tg.InnerTable.RowCount Then
                    Dim ids As Int64() = tg.GetSelectedIDs
                    Dim bAllProductlines As Boolean = True
                    ' An empty selection leaves bAllProductlines True, so the entry is still
                    ' added. A single selected ID of another business object suppresses it.
                    For i As Integer = 0 To ids.Length - 1
                        If Portal.GetItemBOID(ids(i)) <> Nortavex.Business.Constants.Purchase.Objects.ProductLine.Id Then
                            bAllProductlines = False
                            Exit For
                        End If
                    Next
                    If bAllProductlines Then
                        tgShowPopupMenu.MenuBar.AddSeparator()
                        tgShowPopupMenu.MenuBar.Add(Menus("SetTargetDeliveryDate"))
                    End If
                End If
            End If
        End If
        MyBase.OnControlEvent(sender, e)
    End Sub

    Protected Overrides Sub SetAccountRelatedProperties()
        ' The base account handling and the reminder days only run once the account table is
        ' loaded.
        If AccountTable IsNot Nothing Then
            MyBase.SetAccountRelatedProperties()

            ' Negative day counts from the account are clamped to 0. For example, -3 becomes 0 and
            ' 14 stays 14.
            Properties("PurchaseDocument_DaysToRemind").ManagedValue = Math.Max(CDec(AccountTable.GetValue(0, "Account_Purchase_DaysToRemind")), 0D)
            Properties("PurchaseDocument_DaysToRemember").ManagedValue = Math.Max(CDec(AccountTable.GetValue(0, "Account_Purchase_DaysToRemember")), 0D)
        End If
    End Sub

    ''' <summary>
    ''' Undoes clearing payments for the related item IDs through the creditor clearing service. In
    ''' an interactive session the user may be asked twice: once always, and again if the service
    ''' reports that documents will be deleted. Cancel at either prompt aborts. Non-interactive runs
    ''' skip both prompts. Nothing happens without a calling item or without related IDs.
    ''' </summary>
    <CallableAction(CallableActionMode.SharedAction)> _
    Public Shared Sub UndoClearingPayment(ByVal aci As ActionCallerInfo)
        Dim callingItem As BusinessItem = aci.GetCallingBusinessItem()

        If (callingItem IsNot Nothing AndAlso aci.RelatedItemIDRange.Length <> 0) Then
            If callingItem.Portal.Application.Interactive AndAlso callingItem.Ask(Of IInteractive)(OkCancelResult.Ok, "ExplanationUndoPurchaseClearingPayment", "ClearingPayment") = OkCancelResult.Cancel Then
                Exit Sub
            End If

            Dim paymentIds As IEnumerable(Of Long) = aci.RelatedItemIDRange
            Dim service As Nortavex.Business.Finance.Clearing.ICreditorClearingService = ContainerFactory.GetItem(Of Nortavex.Business.Finance.Clearing.ICreditorClearingService)()

            If (callingItem.Portal.Application.Interactive AndAlso service.GetUndoClearingPaymentHasDocumentsToDelete(paymentIds) _
                AndAlso callingItem.Ask(Of IInteractive)(OkCancelResult.Ok, "TransferredDocumentsUndoClearingPaymentWarning", "ClearingPayment") = OkCancelResult.Cancel) Then
                Exit Sub
            End If

            service.UndoClearingPayment(paymentIds)
        End If
    End Sub

    <CallableAction()> _
     Public Sub SetStatusInProcess()
        OnBeforeSetEditableStatus()

        Properties("PurchaseDocument_Status_Dimension_ID").ManagedValue = DocumentBase.DocumentStatus.ID.InProcess
        Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing

        SetReadOnly()
        Save()
    End Sub

    <CallableAction()> _
     Public Sub SetStatusChecking()
        Save()
        Properties("PurchaseDocument_Status_Dimension_ID").ManagedValue = DocumentBase.DocumentStatus.ID.Checking
        Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Checking
        SetReadOnly()
        Save()
    End Sub

    <CallableAction()> _
     Public Sub SetStatusReleased()
        Save()
        Properties("PurchaseDocument_Status_Dimension_ID").ManagedValue = DocumentBase.DocumentStatus.ID.Released
        Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Released
        SetReadOnly()
        Save()
    End Sub

    <CallableAction()> _
    Public Sub SetStatusChanged()
        OnBeforeSetEditableStatus()

        Properties("PurchaseDocument_Status_Dimension_ID").ManagedValue = DocumentBase.DocumentStatus.ID.Preparing
        Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing

        SetReadOnly()
        Save()
    End Sub

    ''' <summary>
    ''' Overridable no-op hook.
    ''' </summary>
    Protected Overridable Sub OnBeforeSetStatusClosed()
    End Sub

    <CallableAction()> _
    Public Sub PreviewPdfLink()
        Dim linkTable As Table = GetTable("[{SQLTemplate.Documents.SelectStandardDocumentsLinks}] WHERE [{SQLTemplate.Documents.WhereHidePrivate}] AND Document_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("427651e7-5748-4003-a0ba-ce303e766b64").MembersID & ") AND Document_Type='.pdf' ORDER BY Document_ID DESC")
        If (linkTable.RowCount > 0) Then
            Dim pdfDocument As FileDocument = Nothing

            Try
                pdfDocument = CType(OpenItem(CLng(linkTable.GetValue(0, "Document_ID")), CLng(linkTable.GetValue(0, "Document_BOID"))), FileDocument)
                pdfDocument.OpenDocumentCopy()
            Finally
                If ((pdfDocument IsNot Nothing) AndAlso Not pdfDocument.IsClosed) Then pdfDocument.Close()
            End Try
        End If
    End Sub

    <CallableAction()> _
    Public Overrides Sub AddDocumentItems()
        Call CreateItem("197d99ab-7709-4239-a401-0c11ff27f577").ShowDialog()
    End Sub

    <CallableAction(CallableActionMode.SharedAction)>
    Public Shared Sub GenerateActivities(ByVal aci As ActionCallerInfo)
        If aci.RelatedItemIDRange.Length > 0 Then
            Dim wizard As Activities.GenerateActivityWizard = _
                CType(Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Activities.Objects.GenerateActivitiesWizard.Guid), Activities.GenerateActivityWizard)
            wizard.RelatedGroupId = Nortavex.Business.Constants.Purchase.Groups.Documents.Id
            wizard.SourceDocumentIds = aci.RelatedItemIDRange
            wizard.Show()
        End If
    End Sub

    ''' <summary>
    ''' After the base logic, a document that is still editable always locks the temporary
    ''' delivery-note number. A saved document also becomes read-only when its edit status is set
    ''' and is not Editing. New documents (ID 0) and an edit status of 0 stay editable.
    ''' </summary>
    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()
        If [ReadOnly] = False Then
            Properties("PurchaseDocument_Order_TempDeliveryNoteNumber").ReadOnly = True
            If ID <> 0 Then
                Dim iId As Long = CLng(Properties(Prefix & "Document_Edit_Status_Dimension_ID").Value)
                If iId <> 0 AndAlso iId <> SalesPurchaseBase.DocumentEditStatus.ID.Editing Then [ReadOnly] = True
            End If
        End If
    End Sub

    Public Function CreateDocumentItem() As BusinessItem
        Return CreateItem(GUID_PURCHASE_LINE_PRODUCT)
    End Function

    ''' <summary>
    ''' Converts this document into a new one of the target type, with this document's ID as the
    ''' only source. It then hides and closes this form and opens the new item.
    ''' </summary>
    Public Overrides Sub CopyDocument(documentGuid As String, Optional ByVal AccountID As Long = 0, Optional ByVal ProjectId As Long = 0, Optional ByVal RecalculatePrices As Boolean = False)
        Dim newItemGuid = New PurchaseDocumentCopyConversion(Application, Portal, BusinessObject.GUID, documentGuid, AccountID, ProjectId, RecalculatePrices).ConvertDocuments({ID}, Nothing, Nothing)
        Hide()
        Close()
        Portal.CurrentInstance.OpenItem(newItemGuid, BusinessItem.OpenStyle.Normal).Show()
    End Sub

    ''' <summary>
    ''' Reads the current, possibly unsaved edit status. WasDeletedToRecycleBin reads the value as
    ''' originally loaded.
    ''' </summary>
    Public Overrides Function IsDeletedToRecycleBin() As Boolean
        Return Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusDeleted.Id
    End Function

    Public Overrides Function WasDeletedToRecycleBin() As Boolean
        Return CLng(Properties("PurchaseDocument_Edit_Status_Dimension_ID").OriginalValue) = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusDeleted.Id
    End Function

    ''' <summary>
    ''' The ID table is built lazily on first access from the portal that is current at that moment.
    ''' Every later access reuses it.
    ''' </summary>
    Public Class DocumentStatus
        Private Shared m_ID As ID_Class
        Public Shared ReadOnly Property ID As ID_Class
            <DebuggerStepThrough> Get
                If m_ID Is Nothing Then
                    m_ID = New ID_Class(Portal.CurrentInstance, GetType(GUID))
                End If
                Return m_ID
            End Get
        End Property
        Public Class GUID
            Public Const InProcess As String = "e2d49bbb-519c-4db8-baed-cdfb8a054a60"
            Public Const Preparing As String = "0559719a-b696-4498-93f5-12c1d886bbbf"
            Public Const Checking As String = "e92ae5a6-45a7-4092-9409-6d12a8d00457"
            Public Const Released As String = "b842f2c2-37a3-47c0-9c10-1fcedc7fb501"
            Public Const Closed As String = "d9ca7285-0bdd-4e66-b529-3e7829b494d8"
        End Class
        Public Class ID_Class
            Public ReadOnly InProcess As Int64
            Public ReadOnly Preparing As Int64
            Public ReadOnly Checking As Int64
            Public ReadOnly Released As Int64
            Public ReadOnly Closed As Int64
            ''' <summary>
            ''' Copies each String constant of the given type into the field of the same name on
            ''' this instance, after resolving it to an item ID through the portal. Constants
            ''' without a matching field are skipped, and fields without a constant stay 0.
            ''' </summary>
            Friend Sub New(ByVal p As Portal, ByVal t As Type)
                For Each fi As Reflection.FieldInfo In t.GetFields()
                    If fi.FieldType Is GetType(String) Then
                        Dim mfi As Reflection.FieldInfo = Me.GetType.GetField(fi.Name)
                        If mfi IsNot Nothing Then
                            mfi.SetValue(Me, p.GetItemIDbyGUID(CStr(fi.GetValue(Nothing))))
                        End If
                    End If
                Next
            End Sub

        End Class
    End Class
End Class
End Namespace
