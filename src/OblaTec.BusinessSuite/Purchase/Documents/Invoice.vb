' Adds purchase-invoice behaviour to a creditor document: screen setup, validation, saving, status
' actions, attachments and QR-code import. A default product and variant come from the creditor
' account. If the saved invoice has no item lines, they are turned into one line priced from the
' invoice total, and a rounding correction closes any gap between the invoice total and the item
' total. Validation runs in OnPropertyValidate and, more fully, in OnBeforeSave. Files scanned or
' picked for an unsaved invoice wait in a preview storage until OnSaveInternal writes them. For a
' saved invoice they are attached at once. QR data is read in a background process and applied
' through a wizard callback.
Imports System.Text
Imports OblaTec.BusinessSuite.Documents
Imports OblaTec.BusinessSuite.Financials.Creditors
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.PropertyNames
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Business.Erp
Imports Nortavex.Business.Finance.PaymentOrders
Imports Nortavex.Business.Purchase
Imports Nortavex.Business.QRCode.Invoice
Imports Nortavex.Business.Taxes
Imports Nortavex.ObjectModel
Imports Nortavex.Utils

Namespace Purchase.Documents
Public Class Invoice
    Inherits CreditorDocumentBase
    Implements IAttachmentAccountingSourceDocument

    ''' <summary>
    ''' Resolved once per invoice from the container; used only by UpdateFromQRCodeData to decide
    ''' between QR and plain IBAN payment details.
    ''' </summary>
    Private ReadOnly ibanValidator As Nortavex.Business.Finance.IProxyIbanValidator = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IProxyIbanValidator)(Nothing)

    ''' <summary>
    ''' Created only when the first file is attached to an unsaved invoice. It collects every file
    ''' added later, is written out in OnSaveInternal and is released in OnDispose.
    ''' </summary>
    Private invoicePreviewFileStorage As IInvoicePreviewFileStorage


    ''' <summary>
    ''' Registers runtime product, variant and keep-address properties before the base setup runs.
    ''' It then adds the red difference info item and the two menus that OnLayout and
    ''' AddSaveNewInvoiceButtonToToolbar place on toolbars.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        Dim p As BusinessProperty = Properties.Add("Runtime_Product_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        p.BrowseGUID = "a91394fa-4495-4c0a-9f1b-fbd334ddeefe"
        p.MustNotSave = False

        Dim pv As BusinessProperty = Properties.Add("Runtime_ProductVariant_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        pv.BrowseGUID = "1d825345-757b-4da8-8c50-751924548817"
        pv.MustNotSave = False

        Dim property_Runtime_KeepAddress As BusinessProperty = Properties.Add("Runtime_KeepAddress", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, Infos.PropertyInfo.ContentType.ctNormal, 0)
        property_Runtime_KeepAddress.Value = False
        property_Runtime_KeepAddress.MustNotSave = False

        MyBase.OnCreate()

        Dim difference As InfoMenuItem = Menus.AddInfoMenuItem("Difference", "", "", "")
        difference.ForeColor = Drawing.Color.Red
        Menus.Add("PurchaseOrderPositions", "SelectPurchaseOrderPositions", "financials", "")
        Menus.Add("SaveAndNew_local", "SaveAndNew", "GenSaveNew", "TTTSaveAndNew")

    End Sub
    ''' <summary>
    ''' Adds product and variant pick-list filters on top of the base rules; the [{...}]
    ''' placeholders refer to other properties of this document.
    ''' </summary>
    Protected Overrides Sub SetUserValidationRulesSQL()
        MyBase.SetUserValidationRulesSQL()

        Dim p As BusinessProperty = Properties("Runtime_Product_ID")
        ' A product qualifies if its variant row is purchasable, or if it is a product row without
        ' a variant that has at least one purchasable variant. In addition, item security must be
        ' off for the product, or a security setting must link it to the document's company.
        Dim productVariantFilterSql = "(ProductVariant_PartPurchase=1 OR (ProductVariant_ID IS NULL AND EXISTS (SELECT ProductVariant_ID FROM terpProductsVariants WHERE ProductVariant_Product_ID=Product_ID AND ProductVariant_PartPurchase=1))) AND (Product_ItemSecurityActive = 0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Product_ID AND ItemSecuritySetting_Related_Item_ID = 0[{PurchaseDocument_Company_ID}]))"

        p.UserValidationRuleSQL = productVariantFilterSql

        Dim pv As BusinessProperty = Properties("RuntimePV_Runtime_ProductVariant_ID")
        ' Only purchasable variants are offered, limited to the chosen runtime product; a product
        ' value of 0 removes that limit. The same company security condition as above applies.
        Dim productFilterSql = "ProductVariant_PartPurchase=1 AND (ProductVariant_Product_ID = [{Runtime_Product_ID}] OR [{Runtime_Product_ID}] = 0) AND (Product_ItemSecurityActive = 0 OR EXISTS (SELECT 1 FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = Product_ID AND ItemSecuritySetting_Related_Item_ID = 0[{PurchaseDocument_Company_ID}]))"

        pv.UserValidationRuleSQL = productFilterSql

    End Sub


    ''' <summary>
    ''' Adds two toolbar cells to the positions grid: one for picking purchase order positions and
    ''' one for the difference caption. The caption is filled at once. A saved invoice whose account
    ''' can still be edited also gets its default creditor product loaded.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Dim GridPositions As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGPositions"), OblaTec.BW2Browser.Controls.TreeGrid)

        Dim tbc As Integer = GridPositions.ToolBar.AddCell(False)
        GridPositions.ToolBar.Add(Menus("PurchaseOrderPositions"), True, tbc)

        tbc = GridPositions.ToolBar.AddCell(False)
        GridPositions.ToolBar.Add(Menus("Difference"), True, tbc)

        RefreshDifference()

        If ID <> 0 AndAlso Not Properties("PurchaseDocument_Account_ID").ReadOnly Then
            RefreshDefaultCreditorProduct()
        End If
    End Sub

    Protected Overrides Sub OnFillToolBar()

        MyBase.OnFillToolBar()

        AddSaveNewInvoiceButtonToToolbar()

    End Sub

    ''' <summary>
    ''' Safe to call on every toolbar fill. The button is inserted right after SaveAndClose only
    ''' when it is not already there, and it is skipped if SaveAndClose is absent. Its enabled state
    ''' then follows the document's read-only flag.
    ''' </summary>
    Protected Sub AddSaveNewInvoiceButtonToToolbar()
        If Host.ToolBar.GetPosition(Menus("SaveAndNew_local"), 0) < 0 Then
            Dim saveAndClose = Host.ToolBar("SaveAndClose")

            If Not saveAndClose Is Nothing Then
                Dim p As Integer = Host.ToolBar.GetPosition(saveAndClose, 0)
                If p >= 0 Then
                    Host.ToolBar.AddAtPosition(Menus("SaveAndNew_local"), p + 1, True, 0)
                End If
            End If
        End If

        If Host.ToolBar.GetPosition(Menus("SaveAndNew_local"), 0) >= 0 Then
            Host.ToolBar("SaveAndNew_local").Enabled = Not [ReadOnly]
        End If
    End Sub

    ''' <summary>
    ''' Rounds a typed invoice total or rounding correction to the accounting precision of the
    ''' document currency. A currency id of 0 means none is set, so the base currency's precision is
    ''' used. The value is replaced only when rounding actually changed it (Difference &lt;&gt; 0);
    ''' zero is never touched.
    ''' </summary>
    Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        Dim PropertyName As String = sender.Name

        If PropertyName = "PurchaseDocument_InvoiceTotal" OrElse PropertyName = "PurchaseDocument_AmountRoundingCorrection" Then
            Dim invoiceTotal As Decimal = CDec(NewValue)

            If invoiceTotal <> 0 Then
                'Check here the InvoiceTotal newvalue's decimals count beyond allowed decimal value for particular currency 
                Dim documentCurrencyId = Me.CurrencyId

                If documentCurrencyId = 0 Then
                    documentCurrencyId = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
                End If

                Dim res = CurrencyCalculatorFactory.Instance.RoundAccountingAmount(invoiceTotal, documentCurrencyId)

                If res.Difference <> 0 Then
                    NewValue = res.Value
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' A new item total refreshes the difference caption. A change of payment detail or electronic
    ''' payment code re-runs SetReadOnly, because PaymentReasonAllowed depends on both.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        Select Case sender.Name
            Case "PurchaseDocument_AmountTotal"
                RefreshDifference()
            Case "PurchaseDocument_AccountPaymentDetail_ID",
                 "PurchaseDocument_ElectronicPaymentCode"
                ' Recomputes read-only flags, among them PurchaseDocument_PaymentReason, which
                ' PaymentReasonAllowed governs.
                Me.SetReadOnly()
        End Select
    End Sub

    ''' <summary>
    ''' When the creditor account changes on a shown form, the loaded flag is cleared so the new
    ''' account's default product replaces the old one.
    ''' </summary>
    Protected Overrides Sub SetAccountRelatedProperties()
        MyBase.SetAccountRelatedProperties()

        If Visible Then
            m_CreditorProductLoaded = False
            RefreshDefaultCreditorProduct()
        End If
    End Sub

    ''' <summary>
    ''' True once the account defaults have been copied into the runtime product fields. It stops
    ''' later refreshes, such as after a grid reload, from overwriting a product the user picked.
    ''' </summary>
    Private m_CreditorProductLoaded As Boolean

    ''' <summary>
    ''' Does nothing on a read-only document. On the first call it reads the account's purchase
    ''' product and variant, using 0 for both when no account is set or no single account row is
    ''' found. It always re-applies the lock on the runtime fields. They become read-only only for a
    ''' saved invoice whose account field is read-only.
    ''' </summary>
    Private Sub RefreshDefaultCreditorProduct()


        If Not [ReadOnly] Then

            If Not m_CreditorProductLoaded Then

                Dim productId As Int64 = 0
                Dim productVariantId As Int64 = 0

                ' -- get set the creditors product:
                Dim recordID As Int64 = Properties("PurchaseDocument_Account_ID").Value

                If recordID <> 0 Then
                    Dim accountTable As Table = GetTable("SELECT Account_Purchase_Product_ID, Account_Purchase_ProductVariant_ID FROM terpAccounts WHERE Account_ID = " + CStr(recordID))

                    If accountTable.RowCount = 1 Then
                        productId = accountTable.GetValue(0, "Account_Purchase_Product_ID")
                        productVariantId = accountTable.GetValue(0, "Account_Purchase_ProductVariant_ID")
                    End If
                End If


                ' ManagedValue is used to set both fields from the account, so later calls can
                ' leave them alone once the loaded flag is set.
                Me.Properties("Runtime_Product_ID").ManagedValue = productId
                Me.Properties("RuntimePV_Runtime_ProductVariant_ID").ManagedValue = productVariantId

                Me.m_CreditorProductLoaded = True

            End If

            Me.Properties("Runtime_Product_ID").ReadOnly = (ID <> 0 AndAlso Properties("PurchaseDocument_Account_ID").ReadOnly)
            Me.Properties("RuntimePV_Runtime_ProductVariant_ID").ReadOnly = (ID <> 0 AndAlso Properties("PurchaseDocument_Account_ID").ReadOnly)

        End If

    End Sub

    ''' <summary>
    ''' Each check is skipped once Cancel is set. Failures throw cancellation exceptions with
    ''' message keys, which stops the save.
    ''' </summary>
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)

        ' A new invoice shown on screen with a total of zero or less needs explicit confirmation.
        ' Any answer other than Ok moves focus to the total field and aborts.
        If Not Cancel AndAlso ID = 0 AndAlso Visible AndAlso CDec(Properties("PurchaseDocument_InvoiceTotal").Value) <= 0 AndAlso Ask(Of IInteractive)(OkCancelResult.Ok, "PurchaseInvoiceZeroInvoiceTotalQuestion", "Prime", False, Nothing, Nothing) <> OkCancelResult.Ok Then
            Properties("PurchaseDocument_InvoiceTotal").FindControl().SetFocus()
            Throw New Exception("Operation cancelled")
        End If

        If Not Cancel Then
            ' Duplicate numbers are checked only when the number or account could have changed:
            ' for new invoices or after editing either field. The stored row of an unchanged saved
            ' invoice is therefore not counted as its own duplicate.
            If ID = 0 OrElse Properties("PurchaseDocument_Account_ID").HasChanged OrElse Properties("PurchaseDocument_Number").HasChanged Then
                If CheckNumber() > 0 Then Throw New BW2CancelledException("InvoiceNumberAlreadyExists", Nothing)
            End If
        End If

        If Not Cancel Then
            Dim electronicPaymentCode As String = Properties("PurchaseDocument_ElectronicPaymentCode").Value

            ' An electronic payment code is accepted only with payment-slip, QR or IBAN payment
            ' details. Without a payment details form this check is skipped.
            If PaymentDetails IsNot Nothing AndAlso Not String.IsNullOrEmpty(electronicPaymentCode) AndAlso
               Not PaymentDetails.IsPaymentSlip AndAlso Not PaymentDetails.IsQR AndAlso
               Not PaymentDetails.IsIbanPayment Then

                Throw New BW2CancelledException("ISR OR Reference code line should be defined only for invoices with payment method [QR] or [IBAN]", Nothing)
            End If
        End If

        If Not Cancel Then
            Dim datumfallig As DateTime = Properties("PurchaseDocument_DateDue").Value

            If datumfallig > DateTime.MinValue AndAlso datumfallig < DocumentDate Then Throw New BW2CancelledException("SalesPurchaseDocumentDateDueBeforeDate", Nothing)
        End If

        ' RequiresValue is reset first so that a requirement from an earlier save attempt does not
        ' stick. The variant then becomes mandatory only when a product is chosen on a shown form
        ' and no variant is set.
        Properties("Runtime_ProductVariant_ID").RequiresValue = False
        If Not Cancel AndAlso Visible AndAlso Properties("Runtime_ProductVariant_ID").IsEmpty AndAlso Not Properties("Runtime_Product_ID").IsEmpty Then Properties("Runtime_ProductVariant_ID").RequiresValue = True

        If Not Cancel AndAlso Not Me.CurrencyFitsPaymentMethod() Then
            Throw New BW2CancelledException("InvalidCurrencyForPaymentMethod", Nothing)
        End If

        If Not Cancel Then
            ' Takes the payment detail type from the embedded payment form if there is one.
            ' Otherwise it uses the business object of the stored payment detail item, or 0 while
            ' that value is still an unresolved ResolveID.
            Dim paymentDetailId = If(PaymentDetails IsNot Nothing,
                                     PaymentDetails.PaymentDetailsBOID,
                                     If(Not TypeOf Properties("PurchaseDocument_AccountPaymentDetail_ID").Value Is ResolveID,
                                        Portal.GetItemBOID(CLng(Properties("PurchaseDocument_AccountPaymentDetail_ID").Value)),
                                        0)
                                     )

            ' SEPA details must pass the country-code check for the company site, using the
            ' account number from the form or from the stored payment detail row. QR details need
            ' a reference code.
            If paymentDetailId = Nortavex.Business.Constants.Finance.Objects.PaymentDetailSepa.Id Then
                Dim accountNumber As String

                If PaymentDetails IsNot Nothing Then
                    accountNumber = PaymentDetails.Properties("Sepa_AccountPaymentDetail_AccountNumber").Value
                Else
                    accountNumber = Portal.GetSQLValue("SELECT AccountPaymentDetail_AccountNumber FROM terpAccountsPaymentDetails WHERE AccountPaymentDetail_ID = " &
                              CLng(Properties("PurchaseDocument_AccountPaymentDetail_ID").Value))
                End If

                AccountPaymentDetailsUtils.AssertSepaCountryCode(Portal, accountNumber, CompanySiteId)
            ElseIf paymentDetailId = Nortavex.Business.Constants.Finance.Objects.PaymentDetailQR.Id AndAlso Properties("PurchaseDocument_ElectronicPaymentCode").IsEmpty Then
                Throw New BW2CancelledException("Reference is mandatory for invoices with payment method [QR]", Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Editing and closing are refused while the invoice belongs to a payment order; the two calls
    ''' differ only in their last flag.
    ''' </summary>
    Protected Overrides Sub OnBeforeSetEditableStatus()
        MyBase.OnBeforeSetEditableStatus()

        PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(Portal, "Purchase", ID, True, True)
    End Sub

    Protected Overrides Sub OnBeforeSetStatusClosed()
        MyBase.OnBeforeSetStatusClosed()

        PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(Portal, "Purchase", ID, True, False)
    End Sub

    ''' <summary>
    ''' Runs for deletes from lists as well as forms. The payment-order check is skipped for
    ''' unchecked, hard and forced deletes, and the call is then passed on to the base class
    ''' handler.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As Infos.BusinessObjectInfo, DeleteInfo As DeleteInfo)
        If Not DeleteInfo.IsDeletingUnchecked _
           AndAlso Not DeleteInfo.HardDelete _
           AndAlso Not DeleteInfo.IsForceDelete(ItemID) Then
            PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(DeleteInfo.Portal, "Purchase", ItemID, True, True)
        End If

        ReflectionInfo.InvokeBaseClass()
    End Sub

    ''' <summary>
    ''' After the base save, a shown invoice gets a default product line when it is new or has no
    ''' item rows in the database. Files pending in the preview storage are added to the same
    ''' script, so they are committed together with the invoice.
    ''' </summary>
    Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
        MyBase.OnSaveInternal(dbs, propertyResolver)

        If Visible Then
            If ID = 0 OrElse CType(Portal.GetSQLValue("Select COUNT(*) FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID = " & ID), Integer) = 0 Then
                Me.CreateDefaultProductLineToDBScript(dbs)
            End If
        End If

        If invoicePreviewFileStorage IsNot Nothing Then
            invoicePreviewFileStorage.SaveToDBScript(dbs, Me)
        End If
    End Sub

    ''' <summary>
    ''' Releases the preview storage and any files it still holds when the invoice is closed without
    ''' saving them.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        MyBase.OnDispose()

        If invoicePreviewFileStorage IsNot Nothing Then
            invoicePreviewFileStorage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Catches "new item" on a documents grid before the base handler runs. The target type comes
    ''' from the drop-down choice when one is selected; a plain button uses the grid's default type.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
        If TypeOf sender Is OblaTec.BW2Browser.Controls.TreeGrid AndAlso e.Name = "MenuItem.NewItem" Then
            Dim documentsGrid = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
            If documentsGrid.IsGridShowingDocuments() Then
                Dim businessObjectGuid As String = documentsGrid.BusinessObjectGUID
                Dim mi As MenuItem = documentsGrid.MenuItem("NewItem")
                If TypeOf mi Is DropDownButtonMenuItem Then
                    Dim ddbmi As DropDownButtonMenuItem = CType(mi, DropDownButtonMenuItem)
                    If ddbmi.SelectedItem IsNot Nothing Then
                        businessObjectGuid = ddbmi.SelectedItem.Key
                    End If
                Else
                    businessObjectGuid = documentsGrid.DefaultBusinessObjectGUID
                End If

                ' For this one business object type, the click is marked handled and a scan is
                ' attached instead of creating a new item the usual way.
                If businessObjectGuid = "e0dc9b8e-5983-42b7-ab5d-8Fa802c549b7" Then
                    e.Handled = True
                    AttachScanDocumentToInvoice()
                End If
            End If
        End If

        MyBase.OnControlEvent(sender, e)

        ' After a data refresh, an empty positions grid re-runs the default creditor product
        ' logic. A refreshed documents grid reloads the invoice attachment into the preview.
        If TypeOf sender Is OblaTec.BW2Browser.Controls.TreeGrid AndAlso e.Name = "AfterRefreshingData" Then
            If sender.Name = "TGPositions" Then
                If CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).InnerTable.RowCount = 0 Then Me.RefreshDefaultCreditorProduct()
            ElseIf CType(sender, OblaTec.BW2Browser.Controls.TreeGrid).IsGridShowingDocuments AndAlso ScanPreview IsNot Nothing Then
                ScanPreview.LoadInvoiceAttachment()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Save-and-new keeps the creditor when Runtime_KeepAddress is set. The GUID, parent, account
    ''' and contact are read before SaveAndClose because this item is closed afterwards. A follow-up
    ''' invoice is created only if the close succeeded: under the parent when it is still open,
    ''' otherwise at portal level. It also gets KeepAddress, so the chain goes on. Without that flag
    ''' the base SaveAndNew runs.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(Key As String, button As Windows.Forms.MouseButtons)
        If Key = "SaveAndNew_local" Then
            If CBool(Properties("Runtime_KeepAddress").Value) Then
                Dim holdGUID As String = BusinessObject.GUID
                Dim property_PurchaseDocument_Parent_Documents_ID As BusinessItem = Me.Parent
                Dim accountid As Int64 = Properties("PurchaseDocument_Account_ID").Value
                Dim accountcontactid As Int64 = Properties("PurchaseDocument_AccountContact_ID").Value

                Menus("SaveAndClose").Click()

                If IsClosed Then
                    Dim b As BusinessItem

                    If property_PurchaseDocument_Parent_Documents_ID Is Nothing OrElse property_PurchaseDocument_Parent_Documents_ID.IsClosed Then
                        b = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem(holdGUID, False)
                    Else
                        b = property_PurchaseDocument_Parent_Documents_ID.CreateItem(holdGUID, False)
                    End If

                    b.Properties("PurchaseDocument_Account_ID").Value = accountid
                    b.Properties("PurchaseDocument_AccountContact_ID").Value = accountcontactid
                    b.Properties("Runtime_KeepAddress").Value = True
                    b.Show()
                End If
            Else
                SaveAndNew()
            End If
            Exit Sub
        End If

        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "PurchaseOrderPositions"
                ' The invoice must be saved first so the selection dialog receives a real document
                ' ID together with its account and currency.
                If Save() Then
                    Dim cpp As BusinessItem = CreateItem("f5098b40-191d-478e-b5e3-4F9c7008e7e7", False)

                    cpp.Properties("Runtime_Account_ID").Value = Properties("PurchaseDocument_Account_ID").Value
                    cpp.Properties("Runtime_PurchaseDocument_ID").Value = Properties("PurchaseDocument_ID").Value
                    cpp.Properties("Runtime_Currency_ID").Value = Properties("PurchaseDocument_Currency_ID").Value

                    ' On a shown form, the picked positions go next to the selected grid row. A
                    ' selected subtotal line receives them as its children, ahead of all top-level
                    ' lines: for example, a smallest top-level NodeOrder of 200 gives 100. For any
                    ' other row, its parent and its NodeOrder are used. Without a selection
                    ' nothing is set.
                    If Visible Then
                        Dim GridPositions As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGPositions"), OblaTec.BW2Browser.Controls.TreeGrid)

                        Dim selectedId As Int64 = GridPositions.SelectedItemID

                        Dim BOID = GridPositions.SelectedItemBOID
                        If Not selectedId = 0 Then
                            If BOID = Portal.GetItemIDbyGUID(GUID_PURCHASE_LINE_SUBTOTAL) Then
                                cpp.Properties("Runtime_DropTarget_ID").ManagedValue = selectedId
                                cpp.Properties("Runtime_DropTarget_NodeOrder").ManagedValue = CType(MyBase.GetSQLValue("Select MIN(PurchaseDocumentItem_NodeOrder) FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID=" & ID & " And PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID Is NULL"), Decimal) - 100
                            Else
                                selectedId = GridPositions.InnerTable.GetValue("PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID")
                                cpp.Properties("Runtime_DropTarget_ID").ManagedValue = selectedId
                                cpp.Properties("Runtime_DropTarget_NodeOrder").ManagedValue = GridPositions.InnerTable.GetValue("PurchaseDocumentItem_NodeOrder")
                            End If
                        End If
                    Else
                        ' Without a form, the lines are added after the last top-level line: for
                        ' example, a largest NodeOrder of 700 gives 800, with step 1 between the
                        ' inserted lines.
                        cpp.Properties("Runtime_DropTarget_NodeOrder").ManagedValue = CType(MyBase.GetSQLValue("Select MAX(PurchaseDocumentItem_NodeOrder) FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID=" & ID & " And PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID Is NULL"), Decimal) + 100
                        cpp.Properties("Runtime_DropTarget_NodeOrderStep").ManagedValue = 1
                    End If
                    cpp.ShowDialog()
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Shows item total minus invoice total next to the localized "Difference" caption, or an empty
    ''' caption when they match. For example, 1234.5 minus 0 reads "…: 1,234.50" in a culture that
    ''' uses comma grouping. Errors such as unconvertible values are swallowed and leave the caption
    ''' as it was.
    ''' </summary>
    Private Sub RefreshDifference()
        Try
            Dim mi As InfoMenuItem = Menus("Difference")
            Dim differenceValue As Decimal = CType(Properties("PurchaseDocument_AmountTotal").Value, Decimal) - CType(Properties("PurchaseDocument_InvoiceTotal").Value, Decimal)

            If differenceValue = 0 Then
                mi.CurrentCaption = ""
            Else
                mi.CurrentCaption = Me.GetCaptionByKey("Difference") & ": " & differenceValue.ToString("#,##0.00")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' On an editable invoice the due date is locked according to the payment conditions. On a
    ''' shown form the purchase order menu follows the item lines' read-only state, and the runtime
    ''' product fields use the same lock rule as RefreshDefaultCreditorProduct.
    ''' </summary>
    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()

        If Not [ReadOnly] Then
            Me.SetDateDueReadOnlyByPaymentConditions()
        End If

        If Visible Then
            If Menus.KeyExists("PurchaseOrderPositions") Then Menus("PurchaseOrderPositions").Enabled = Not Me.DocumentItemsReadOnly
            Properties("Runtime_Product_ID").ReadOnly = (ID <> 0 AndAlso Properties("PurchaseDocument_Account_ID").ReadOnly)
            Properties("RuntimePV_Runtime_ProductVariant_ID").ReadOnly = (ID <> 0 AndAlso Properties("PurchaseDocument_Account_ID").ReadOnly)

            Properties("PurchaseDocument_PaymentReason").ReadOnly = Not PaymentReasonAllowed()
        End If
    End Sub

    ''' <summary>
    ''' A payment reason is allowed only while no electronic payment code is set. When a payment
    ''' details form is present, its own PaymentReasonAllowed must also be true.
    ''' </summary>
    Private Function PaymentReasonAllowed() As Boolean
        Dim emptyElectronicPaymentCode = Properties("PurchaseDocument_ElectronicPaymentCode").IsEmpty

        If PaymentDetails Is Nothing Then
            Return emptyElectronicPaymentCode
        End If

        Return emptyElectronicPaymentCode AndAlso PaymentDetails.PaymentReasonAllowed
    End Function

    ''' <summary>
    ''' Returns how many other invoices of the same creditor already have this number. Only business
    ''' objects of one configured group count, and one edit status is excluded. It returns 0 when
    ''' the account or number is empty or the query fails. Single quotes are doubled and the number
    ''' is trimmed before it is placed in the SQL.
    ''' </summary>
    Private Function CheckNumber() As Integer
        Try
            If Properties("PurchaseDocument_Account_ID").IsEmpty OrElse Properties("PurchaseDocument_Number").IsEmpty Then Return 0

            Dim Account_ID As Int64 = Properties("PurchaseDocument_Account_ID").Value
            Dim Invoice_Number As String = CType(Properties("PurchaseDocument_Number").Value, String).Replace("'", "''").Trim
            Dim countdouble As Integer = CType(MyBase.GetSQLValue("SELECT COUNT(*) FROM terpPurchaseDocuments WHERE PurchaseDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("0c3e8197-97e8-4700-8c40-8b5be4c422b4").MembersID & ") AND " & "PurchaseDocument_Account_ID=" & Account_ID & " AND PurchaseDocument_Number='" & Invoice_Number & "' AND PurchaseDocument_Edit_Status_Dimension_ID <> " & Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")), Integer)

            Return countdouble
        Catch
            Return 0
        End Try
    End Function

#Region " Runtime Properties for Credit"

    ''' <summary>
    ''' Looked up on each access from the hosted payment form. It is Nothing when the invoice has no
    ''' host or that form has no business item, so callers must check for Nothing.
    ''' </summary>
    Private ReadOnly Property PaymentDetails As DocumentAccountPaymentDetails
        Get
            If Host IsNot Nothing Then
                Dim paymentHost = CType(Host.Control("formHostPaymentDetails"), OblaTec.BW2Browser.Forms.FormHost)

                If (paymentHost IsNot Nothing) AndAlso (paymentHost.BusinessItem IsNot Nothing) Then
                    Return CType(paymentHost.BusinessItem, DocumentAccountPaymentDetails)
                End If
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The PDF preview sub-form, found the same way as PaymentDetails and likewise Nothing without
    ''' a host.
    ''' </summary>
    Private ReadOnly Property ScanPreview As InvoicePdfPreview
        Get
            If Host IsNot Nothing Then
                Dim previewHost As OblaTec.BW2Browser.Forms.FormHost = CType(Host.Control("formHostScanPreview"), OblaTec.BW2Browser.Forms.FormHost)

                If (previewHost IsNot Nothing) AndAlso (previewHost.BusinessItem IsNot Nothing) Then Return CType(previewHost.BusinessItem, InvoicePdfPreview)
            End If

            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Adds the default line only when a variant is set; a product without a variant creates no
    ''' line.
    ''' </summary>
    Private Sub CreateDefaultProductLineToDBScript(ByVal dbs As DBScript)
        If Not Properties("Runtime_ProductVariant_ID").IsEmpty Then _
            CreateInvoiceProductLineToDBScript(dbs,
                                               Properties("Runtime_Product_ID").Value,
                                               Properties("Runtime_ProductVariant_ID").Value)
    End Sub

    ''' <summary>
    ''' Adds one product line with quantity 1 to the script, priced from the given amount or, when
    ''' amount is 0, from the invoice total. A new invoice is linked through a ResolveID that is
    ''' resolved once the script runs. Returns the line's GUID.
    ''' </summary>
    Public Function CreateInvoiceProductLineToDBScript(ByVal dbs As DBScript, productId As Int64, productVariantId As Int64, Optional amount As Decimal = 0) As String
        If amount = 0 Then amount = Properties("PurchaseDocument_InvoiceTotal").Value

        Dim cpi As BusinessItem = CreateItem(Nortavex.Business.Constants.Purchase.Objects.ProductLine.Guid, False)

        If ID <> 0 Then
            cpi.Properties("PurchaseDocumentItem_PurchaseDocument_ID").ManagedValue = ID
        Else
            cpi.Properties("PurchaseDocumentItem_PurchaseDocument_ID").ManagedValue = New ResolveID(UniqueId)
        End If

        cpi.Properties("PurchaseDocumentItem_ExplicitPrizing").ManagedValue = True
        cpi.Properties("PurchaseDocumentItem_Product_ID").ManagedValue = productId
        cpi.Properties("PurchaseDocumentItem_ProductVariant_ID").ManagedValue = productVariantId
        cpi.Properties("PurchaseDocumentItem_Quantity").ManagedValue = 1

        Dim taxCalculator As ITaxCalculator = Nortavex.ContainerFactory.GetItem(Of ITaxCalculator)(Nothing)
        Dim tcID As Int64 = cpi.Properties("PurchaseDocumentItem_Taxcode_ID").ValueAsInt64

        ' For a tax-inclusive code the amount is the price. Otherwise the price is the amount
        ' minus what GetTaxGross returns for that code: an amount of 108 with a returned 8 gives a
        ' price of 100. The tax code is the one the new line holds after its product and variant
        ' were set.
        If taxCalculator.IsInclusive(tcID) Then
            cpi.Properties("PurchaseDocumentItem_Prize").ManagedValue = amount
        Else
            Dim gross As Decimal = taxCalculator.GetTaxGross(tcID, amount)

            cpi.Properties("PurchaseDocumentItem_Prize").ManagedValue = amount - gross
        End If

        cpi.SaveToDBScript(dbs, False)

        Dim lineGuid As String = cpi.GUID
        cpi.CloseToDBScript(dbs)

        Dim resolver As String

        If ID <> 0 Then
            resolver = ID.ToString
        Else
            resolver = ResolveID.GetResolverString(dbs, MyBase.GUID)
        End If

        ' -- finalize
        dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_AmountRoundingCorrection=PurchaseDocument_InvoiceTotal-PurchaseDocument_AmountTotal WHERE PurchaseDocument_ID=" & resolver)

        OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase.RefreshAmounts(dbs, Prefix, resolver)

        Return cpi.GUID
    End Function

#End Region


    ''' <summary>
    ''' Scans into a timestamped PDF in the temp folder; the scanner call may return a different
    ''' path. A new invoice holds the file in preview storage until it is saved. A saved invoice
    ''' gets the attachment at once in its own transaction.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub AttachScanDocumentToInvoice()
        Dim fileName As String = IO.Path.Combine(Portal.TempPath, $"PurchaseInvoice_{Date.Now:yyyyMMdd_HHmmss}.pdf")

        fileName = ScannedDocumentSearch.ScanDocument(Me, fileName, "pdf")

        If ID = 0 Then
            AttachFileWithPreview(fileName)
        Else
            Dim service = Nortavex.ContainerFactory.GetItem(Of IDocumentService)(Nothing)
            Using dbs = Portal.CreateTransactionalDBScript
                service.CreateAttachment(dbs, ID, fileName, 0, Nothing, Nothing, False, Nothing)
                dbs.Execute()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Unsaved invoices let the user pick one PDF from the personal folder for preview storage;
    ''' saved invoices use the base attachment handling.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub AttachFilesToInvoice()
        If ID = 0 Then
            Dim fileName As String = FileDialog.OpenFile(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), "(*.pdf)|*.pdf")
            AttachFileWithPreview(fileName)
        Else
            AttachFiles()
        End If
    End Sub

    ''' <summary>
    ''' Ignores empty or missing paths. Otherwise it queues the file for saving and shows it in the
    ''' preview. A later file replaces the shown preview but stays queued as well.
    ''' </summary>
    Public Sub AttachFileWithPreview(fileName As String)
        If Not String.IsNullOrEmpty(fileName) AndAlso IO.File.Exists(fileName) Then
            If invoicePreviewFileStorage Is Nothing Then
                invoicePreviewFileStorage = Nortavex.ContainerFactory.GetItem(Of IInvoicePreviewFileStorage)(Nothing)
            End If
            invoicePreviewFileStorage.AddFile(fileName)

            If ScanPreview IsNot Nothing Then
                ScanPreview.DocumentPath = fileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves pending changes and reloads values first, so the checks use stored totals. The invoice
    ''' total must equal a non-zero item total. The status must be one specific status, and the edit
    ''' status must not be the one CheckNumber excludes. Failures throw localizable errors.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetInvoiceStatusChecking()
        If MyBase.NeedsSave Then Me.Save()

        MyBase.UpdateProperties(False)

        If CDec(Properties("PurchaseDocument_InvoiceTotal").Value) <> CDec(Properties("PurchaseDocument_AmountTotal").Value) Then _
            Throw New Nortavex.LocalizableException("PurchaseInvoiceAmountTotalNotEqualToInvoiceTotalError", "Action failed: total amount is not equal to sum of items")

        If CDec(Properties("PurchaseDocument_AmountTotal").Value) = 0 Then _
            Throw New Nortavex.LocalizableException("PurchaseInvoiceZeroTotalAmountError", "Action failed: total amount is 0")

        If CLng(Properties("PurchaseDocument_Status_Dimension_ID").Value) <> Portal.GetItemIDbyGUID("0559719a-b696-4498-93f5-12c1d886bbbf") OrElse CLng(Properties("PurchaseDocument_Edit_Status_Dimension_ID").Value) = Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6") Then
            Throw New Nortavex.LocalizableException("PurchaseInvoiceWrongStatus", "Action failed: current status is incompatible")
        Else
            Me.SetStatusChecking()
        End If
    End Sub

    ''' <summary>
    ''' Same checks as SetInvoiceStatusChecking against a different required status. It neither
    ''' saves nor reloads, so it checks the values currently held.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub SetInvoiceStatusReleased()
        If CDec(Properties("PurchaseDocument_InvoiceTotal").Value) <> CDec(Properties("PurchaseDocument_AmountTotal").Value) Then _
            Throw New Nortavex.LocalizableException("PurchaseInvoiceAmountTotalNotEqualToInvoiceTotalError", "Action failed: total amount is not equal to sum of items")

        If CDec(Properties("PurchaseDocument_AmountTotal").Value) = 0 Then _
            Throw New Nortavex.LocalizableException("PurchaseInvoiceZeroTotalAmountError", "Action failed: total amount is 0")

        If CLng(Properties("PurchaseDocument_Status_Dimension_ID").Value) <> Portal.GetItemIDbyGUID("e92ae5a6-45a7-4092-9409-6d12a8d00457") OrElse CLng(Properties("PurchaseDocument_Edit_Status_Dimension_ID").Value) = Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6") Then
            Throw New Nortavex.LocalizableException("PurchaseInvoiceWrongStatus", "Action failed: current status is incompatible")
        Else
            Me.SetStatusReleased()
        End If
    End Sub

    ''' <summary>
    ''' When this invoice is updated elsewhere and its form is still open, cached actions and the
    ''' toolbar are rebuilt to match the new state.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As OblaTec.BW2Browser.Infos.BusinessObjectInfo)
        MyBase.OnServerEventItemUpdated(ItemID, boi)

        If ItemID = ID AndAlso Visible AndAlso Not CType(Host, OblaTec.BW2Browser.Forms.Control).Disposed Then
            MyBase.Actions.Reset()
            MyBase.UpdateToolBar()
        End If
    End Sub

#Region "Source Document"

    ''' <summary>
    ''' Decided only by this invoice's edit status, which must be "in process"; the documentID
    ''' argument is not read.
    ''' </summary>
    Public Function CanDeleteSourceDocument(documentID As Long) As Boolean Implements IAttachmentAccountingSourceDocument.CanDeleteSourceDocument
        Return Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusInProcess.Id
    End Function

    Private ReadOnly Property IAttachmentParent_UniqueId As ItemUniqueId Implements IAttachmentParent.UniqueId
        Get
            Return New ItemUniqueId(ID, BusinessObject.ID, GUID)
        End Get
    End Property

    Private ReadOnly Property IAttachmentParent_BusinessItem As BusinessItem Implements IAttachmentParent.BusinessItem
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Summary As String Implements IAttachmentAccountingSourceDocument.Summary
        Get
            Return MyBase.Properties("PurchaseDocument_Number").ValueAsString
        End Get
    End Property

    Private ReadOnly Property IAttachmentAccountingSourceDocument_DocumentDate As DateTime Implements IAttachmentAccountingSourceDocument.DocumentDate
        Get
            Return Me.DocumentDate
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Works only on an unsaved invoice with a previewed file. The file is read in a background
    ''' process. A cancellation during reading leaves info as Nothing and ends here. Read errors are
    ''' shown together and logged with any "lines" detail. If no QR items were found at all, the
    ''' method stops. Otherwise the controller's wizard is shown modally and applies the chosen data
    ''' through UpdateFromQRCodeData.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Async Sub ReadQRCode()
        If ID = 0 AndAlso ScanPreview IsNot Nothing AndAlso Not String.IsNullOrEmpty(ScanPreview.DocumentPath) Then
            Dim settings = New BackgroundProcessSettings With {.Title = GetCaptionByKey("ReadQRCode")}
            Dim noItems As Boolean = False
            Dim info As InvoiceQRCodeResult = Nothing

            Await Me.ExecuteAsBackgroundProcessAsync(settings,
                                                  Async Function(backgroundProcess)
                                                      backgroundProcess.SetStatusInfo(Portal.Cache.GetItemTextMedium(ID))

                                                      Try
                                                          backgroundProcess.SetInfoLine1(GetCaptionByKey("ReadingFromQRCodeFromFile"))
                                                          backgroundProcess.SetInfoLine2(String.Empty)

                                                          Dim reader = Nortavex.ContainerFactory.GetItem(Of IInvoiceQRCodeReader)(Nothing)

                                                          info = Await reader.Read(ScanPreview.DocumentPath)

                                                          noItems = info.Items.IsEmpty()

                                                          backgroundProcess.SetInfoLine1(String.Empty)
                                                          backgroundProcess.SetInfoLine2(String.Empty)
                                                      Catch cex As BW2CancelledException
                                                          backgroundProcess.SetInfoLine2("(" & GetCaptionByKey("Cancelled") & ")")
                                                      End Try
                                                  End Function,
                                                  True)

            Host.GetForm.Activate()

            If info Is Nothing Then Return

            If info.Exception IsNot Nothing Then
                Dim details As New Hashtable
                Dim sb As New StringBuilder

                For Each ex In info.Exception.InnerExceptions
                    sb.AppendLine(ex.Message)

                    Dim detSb As New StringBuilder

                    If ex.Data?.Contains("lines") = True Then
                        Dim lines = TryCast(ex.Data("lines"), IEnumerable(Of String))

                        If lines IsNot Nothing Then
                            For Each line In lines
                                detSb.AppendLine(line)
                            Next
                        End If
                    End If

                    Portal.Trace.Log(ex, detSb.ToString, Me)
                Next

                details("Details") = sb.ToString
                ShowInformation(Of IInteractive)("QRCodeHasErrors", "Prime", False, details)

                ' With errors but some readable items, the method continues to the wizard after
                ' showing the errors.
                If noItems Then Return
            ElseIf noItems Then
                ShowInformation(Of IInteractive)("NoQRCodeFound", "Prime", False, Nothing)
                Return
            End If

            Dim controller = Nortavex.ContainerFactory.GetItem(Of IInvoiceQRCodeController)(Nothing)

            controller.Init(Me)

            Dim wizard = Await controller.GetWizard(info.Items, Sub(qrUpdate As UpdateInfo) Me.UpdateFromQRCodeData(qrUpdate))

            Dim modalView As Nortavex.Controls.IModalView = wizard

            If modalView IsNot Nothing Then modalView.ShowModal()
        End If
    End Sub

    ''' <summary>
    ''' Copies account, currency, amount and message from the QR data. The IBAN is tried as a
    ''' QR-IBAN: if ValidateQRIban throws for any reason, it is stored with plain IBAN payment
    ''' details; otherwise with QR payment details. Payment details are set only when the payment
    ''' form is present.
    ''' </summary>
    Private Sub UpdateFromQRCodeData(qrUpdate As UpdateInfo)
        Properties("PurchaseDocument_Account_ID").Value = qrUpdate.AccountId
        Properties("PurchaseDocument_Currency_ID").Value = qrUpdate.CurrencyId
        Properties("PurchaseDocument_InvoiceTotal").Value = qrUpdate.Amount

        Dim isValidQRIban = False

        Try
            ibanValidator.ValidateQRIban(qrUpdate.Iban)
            isValidQRIban = True
        Catch
        End Try

        If PaymentDetails IsNot Nothing Then
            If isValidQRIban Then
                PaymentDetails.PaymentDetailsBOGuid = Nortavex.Business.Constants.Finance.Objects.PaymentDetailQR.Guid
                PaymentDetails.Properties("QR_AccountPaymentDetail_AccountNumber").Value = qrUpdate.Iban
                PaymentDetails.Properties("QR_AccountPaymentDetail_ReferenceNumber").Value = qrUpdate.ReferenceNumber
            Else
                PaymentDetails.PaymentDetailsBOGuid = Nortavex.Business.Constants.Finance.Objects.PaymentDetailIban.Guid
                PaymentDetails.Properties("IBAN_AccountPaymentDetail_AccountNumber").Value = qrUpdate.Iban
                PaymentDetails.Properties("IBAN_AccountPaymentDetail_ReferenceNumber").Value = qrUpdate.ReferenceNumber
            End If
        End If

        Properties("PurchaseDocument_PaymentReason").Value = qrUpdate.Message
    End Sub

End Class
End Namespace
