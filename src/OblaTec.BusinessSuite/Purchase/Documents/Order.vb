' Purchase order document. It adds two actions to the positions grid: creating lines from item
' demands through a dialog, and splitting one product line into two by a quantity the user enters.
' A split prompts in GetProductLineSplitQuantity, then SplitProductLine reduces the source line
' and saves a copy made by CopyProductDocumentItem in a single transactional script. Deleting an
' order is blocked once anything has been delivered, and the warehouse field locks while the lines
' meet the drop-shipment count test.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports Nortavex.Business

Namespace Purchase.Documents
Public Class Order
    Inherits DocumentBase

    ''' <summary>
    ''' Serves as both the menu key and its caption key, so OnCreate, OnMenuItemClick and
    ''' OnControlEvent must agree on it.
    ''' </summary>
    Private Const SplitProductLineActionKey As String = "SplitProductLine"

#Region "Overridables"
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        'Add button for document propasal creation
        Dim mi As BW2Browser.Tools.MenuItem
        ' The menu is enabled unless the order's status equals the status found by GUID; OnLayout
        ' later sets Enabled again from DocumentItemsReadOnly.
        mi = Menus.Add("AddItemDemandsAsLines", "AddItemDemandsAsLines", "PurchaseProposal", "AddItemDemandsAsLinesTooltip")
        'Allowed if status <> blocked
        If CLng(Properties(Prefix & "Document_Status_Dimension_ID").Value) <> Portal.GetItemIDbyGUID("b255a3d1-216c-43ec-9466-9b1942cd32de") Then
            mi.Enabled = True
        Else
            mi.Enabled = False
        End If
        mi = Nothing

        ' Registered here but placed on no toolbar; OnControlEvent adds it only to the grid's
        ' right-click menu.
        Menus.Add(SplitProductLineActionKey, SplitProductLineActionKey, "LogWarehousePositionSplit", "")
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        ' Forms without the positions grid skip the whole block.
        If Host.Control("TGPositions") IsNot Nothing Then
            With DirectCast(Host.Control("TGPositions"), TreeGrid)
                Dim cid As Integer = .ToolBar.AddCell
                .ToolBar.Add(Menus("AddItemDemandsAsLines"), True, cid)
                ' The grid and the demand action share one read-only flag, so the action stays
                ' disabled exactly while the lines can't be edited.
                .ReadOnly = DocumentItemsReadOnly
                'Disable if license is expired
                Menus("AddItemDemandsAsLines").Enabled = Not DocumentItemsReadOnly
            End With
        End If
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "AddItemDemandsAsLines"
                ' An unsaved order (ID 0) is saved first. If Save returns false, or a data
                ' exception is reported through OnDataException, the dialog is not opened.
                If Not ID <> 0 Then
                    Try
                        Dim SaveResult = Save()
                        If Not SaveResult Then Return
                    Catch dex As BW2DataException
                        OnDataException(dex, False)
                        Return
                    End Try
                End If

                Dim AddItemDemand As BusinessItem = CreateItem("e20b8768-1a56-40a1-8b0b-c044b88ce823", False)
                ' The dialog receives this order's warehouse and account properties as its runtime
                ' inputs.
                AddItemDemand.Properties("Runtime_OrderWarehouse_ID").Value = Properties("PurchaseDocument_Warehouse_ID")
                AddItemDemand.Properties("Runtime_OrderAccount_ID").Value = Properties("PurchaseDocument_Account_ID")
                AddItemDemand.ShowDialog()
            Case SplitProductLineActionKey
                Dim grid As TreeGrid = DirectCast(Host.Control("TGPositions"), TreeGrid)
                ' Enforced here as well as in the popup menu: exactly one selected row, and it
                ' must be a product line.
                If grid.GetSelectedIDs().Count() <> 1 OrElse grid.SelectedItemBOID <> Nortavex.Business.Constants.Purchase.Objects.ProductLine.Id Then
                    Throw New InvalidOperationException("Only one product line can be split")
                End If
                Dim quantity As Decimal = GetProductLineSplitQuantity(grid.SelectedItemID)
                ' GetProductLineSplitQuantity returns Decimal.MinValue when the user enters 0 or
                ' less, so this test stops the split.
                If quantity > 0 Then
                    SplitProductLine(grid.SelectedItemID, quantity)
                End If
        End Select
    End Sub

    Protected Overrides Sub SetUserValidationRulesSQL()
        MyBase.SetUserValidationRulesSQL()

        ' Only companies that are active and allowed under the Purchase role can be chosen.
        Properties(Prefix & "Document_Company_ID").UserValidationRuleSQL = "([{SQLTemplate.Company.WhereAllowROLE(ROLE=Purchase)}]) AND Company_Active = 1"
        Dim CompanyIDPropertyName As String = Prefix & "Document_Company_ID"
        ' When a company is set, the site must belong to it; with company 0 any allowed site of an
        ' active company passes.
        Properties(Prefix & "Document_CompanySite_ID").UserValidationRuleSQL = "([{" + CompanyIDPropertyName + "}]=0 OR CompanySite_Company_ID = [{" + CompanyIDPropertyName + "}]) AND ([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Purchase)}]) AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
    End Sub

    ''' <summary>
    ''' ItemID is the order's own ID here. Any non-zero delivered total across its lines blocks the
    ''' delete.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BW2Browser.Infos.BusinessObjectInfo, DeleteInfo As BW2Browser.DeleteInfo)
        If CDec(DeleteInfo.Portal.GetSQLValue("SELECT SUM(PurchaseDocumentItem_Delivered_Quantity) FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID=" & ItemID)) <> 0 Then
            Throw New BW2SecurityException("AlreadyAcknowledged")
        End If
        BW2Browser.Tools.ReflectionInfo.InvokeBaseClass()
        ' Queued after the base handling. Demand items on this order go from Ordered back to
        ' Released and lose their document and line links.
        DeleteInfo.AdditionalDBScript.AddSQL("UPDATE terpProductsVariantsDemandsItems SET ProductVariantDemandItem_Status_Dimension_ID=CASE WHEN ProductVariantDemandItem_Status_Dimension_ID=" & SalesPurchaseBase.DemandItemStatus.ID.Ordered & " THEN " & SalesPurchaseBase.DemandItemStatus.ID.Released & " ELSE ProductVariantDemandItem_Status_Dimension_ID END, ProductVariantDemandItem_PurchaseDocument_ID=NULL, ProductVariantDemandItem_PurchaseDocumentItem_ID=NULL WHERE ProductVariantDemandItem_PurchaseDocument_ID=" & ItemID)
    End Sub

    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()
        ' Read-only orders and orders without lines skip the query and leave the warehouse field's
        ' flag as the base set it.
        If Not Me.ReadOnly AndAlso Me.HasPositions Then

            ' Lines with a variant minus lines requiring delivery; with 3 variant lines of which 2
            ' require delivery the result is 1, which locks the warehouse field.
            Dim SQL = String.Format(
"SELECT SUM(CASE WHEN PurchaseDocumentItem_ProductVariant_ID IS NOT NULL THEN 1 ELSE 0 END) -
 SUM(CASE WHEN PurchaseDocumentItem_RequiresDelivery = 1 THEN 1 ELSE 0 END) AS DropShipmentLineCount
FROM terpPurchaseDocumentsItems
WHERE PurchaseDocumentItem_PurchaseDocument_ID = {0}", Me.ID)
            Dim HasDropShipmentLine As Boolean = CInt(Portal.GetSQLValue(SQL)) > 0
            Properties("PurchaseDocument_Warehouse_ID").ReadOnly = HasDropShipmentLine
        End If
    End Sub

#End Region

#Region "Public"

    ''' <summary>
    ''' Exposed as a callable action. It sets the status found by GUID through ManagedValue and
    ''' saves at once.
    ''' </summary>
    <CallableAction()>
    Public Sub MoveToWarehouseIncoming()
        Properties("PurchaseDocument_Status_Dimension_ID").ManagedValue = Portal.GetItemIDbyGUID("bc2b22ad-ff15-40cd-ae56-14a17363c754")
        Save()
    End Sub

#End Region

#Region "Privates"
    ''' <summary>
    ''' Orders opt out of the bank-account security check.
    ''' </summary>
    Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The target date stays editable after the order is released.
    ''' </summary>
    Protected Overrides Function TargetDateEditableAfterRelease() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        If sender.Name = "TGPositions" AndAlso TypeOf e Is TreeGrid.OnShowPopupMenu Then
            ' The split entry appears only while the edit status is Released or InProcess, which
            ' are the same states SplitProductLine accepts.
            If Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id OrElse Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusInProcess.Id Then
                With DirectCast(sender, TreeGrid)
                    With DirectCast(e, TreeGrid.OnShowPopupMenu)
                        ' The row index must fall inside the table, and exactly one product line
                        ' must be selected, matching the check in OnMenuItemClick.
                        If .RowIndex > -1 AndAlso .RowIndex < DirectCast(sender, TreeGrid).InnerTable.RowCount AndAlso DirectCast(sender, TreeGrid).GetSelectedIDs().Count() = 1 AndAlso DirectCast(sender, TreeGrid).SelectedItemBOID = Nortavex.Business.Constants.Purchase.Objects.ProductLine.Id Then
                            .MenuBar.AddSeparator()
                            .MenuBar.Add(Menus(SplitProductLineActionKey))
                        End If
                    End With
                End With
            End If
        End If
    End Sub

    Protected Overridable Function GetProductLineSplitQuantity(documentItemId As Long) As Decimal
        Dim documentItem As BusinessItem = OpenItem(documentItemId)
        Try
            ' Open quantity = ordered − delivered − cancelled; 10 ordered, 4 delivered and 1
            ' cancelled leave 5.
            Dim remaining As Decimal = (documentItem.Properties("PurchaseDocumentItem_Quantity").ValueAsDecimal - documentItem.Properties("PurchaseDocumentItem_Delivered_Quantity").ValueAsDecimal) - documentItem.Properties("PurchaseDocumentItem_Cancelled_Quantity").ValueAsDecimal
            If remaining <= 0 Then
                Throw New Nortavex.LocalizableException("FullyDelivered", "Fully Delivered")
            End If
            ' Prompts with InputDecimal, passing 1, 0 and the remaining quantity.
            Dim quantity As Decimal = Application.InputDecimal(Me, "Quantity", 1, 0, remaining, "SplitProductLineQuantity", "msgbox2")
            ' Decimal.MinValue marks a cancelled or empty answer for the caller's quantity > 0
            ' test.
            If quantity <= 0 Then
                Return Decimal.MinValue
            End If
            Return quantity
        Finally
            ' The item is closed whether the prompt succeeds or throws.
            BusinessItem.CloseItemIfOpen(documentItem)
        End Try
    End Function

    Protected Overridable Sub SplitProductLine(documentItemId As Long, quantity As Decimal)
        If Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 <> Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id AndAlso
           Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 <> Nortavex.Business.Constants.Purchase.Dimensions.EditStatusInProcess.Id Then
            Throw New InvalidOperationException("Operation is not permitted in this status")
        End If
        ' Despite its name, the flag is true when the order is Released. That status is switched
        ' to InProcess for the split and restored in the Finally block.
        Dim inProcess = Properties("PurchaseDocument_Edit_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id
        If inProcess Then
            SetStatusInProcess()
        End If
        Dim sourceDocumentItem As BusinessItem = OpenItem(documentItemId, BusinessItem.OpenStyle.OpenForWrite)
        Try
            ' Recomputed from the line opened for write, because the prompt's copy was closed, and
            ' any quantity outside (0, remaining] is rejected.
            Dim remaining As Decimal = (sourceDocumentItem.Properties("PurchaseDocumentItem_Quantity").ValueAsDecimal - sourceDocumentItem.Properties("PurchaseDocumentItem_Delivered_Quantity").ValueAsDecimal) - sourceDocumentItem.Properties("PurchaseDocumentItem_Cancelled_Quantity").ValueAsDecimal
            If quantity <= 0 OrElse quantity > remaining Then
                Throw New ArgumentException("quantity")
            End If
            Using dbs As BW2Browser.Database.DBScript = Portal.CreateTransactionalDBScript
                Dim productItemCopy As BusinessItem = CopyProductDocumentItem(sourceDocumentItem, quantity)
                ' Price and discount are read before the quantity changes and written back
                ' afterwards, so the source line keeps its original values whatever the quantity
                ' change does to them.
                Dim price As Decimal = sourceDocumentItem.Properties("PurchaseDocumentItem_Prize").ValueAsDecimal
                Dim pDisount As Decimal = sourceDocumentItem.Properties("PurchaseDocumentItem_DiscountPercent").ValueAsDecimal
                ' Splitting 3 from a line of 10 leaves 7 here, while the copy holds 3.
                sourceDocumentItem.Properties("PurchaseDocumentItem_Quantity").Value = sourceDocumentItem.Properties("PurchaseDocumentItem_Quantity").ValueAsDecimal - productItemCopy.Properties("PurchaseDocumentItem_Quantity").ValueAsDecimal
                sourceDocumentItem.Properties("PurchaseDocumentItem_Prize").Value = price
                sourceDocumentItem.Properties("PurchaseDocumentItem_DiscountPercent").Value = pDisount
                ' Overrides can add statements to the same script before either line is saved.
                OnProductSplitItemCreated(dbs, productItemCopy, sourceDocumentItem)
                sourceDocumentItem.SaveAndCloseToDBScript(dbs)
                productItemCopy.SaveAndCloseToDBScript(dbs)
                ' Both saves run in one transactional script, so either both lines change or
                ' neither does.
                dbs.Execute()
            End Using
        Finally
            ' The Released status is restored and the item closed even when the split fails.
            If inProcess Then
                SetStatusReleased()
            End If
            BusinessItem.CloseItemIfOpen(sourceDocumentItem)
        End Try
    End Sub

    ''' <summary>
    ''' Empty hook for derived classes; it runs inside the split's transaction.
    ''' </summary>
    Protected Overridable Sub OnProductSplitItemCreated(dbs As BW2Browser.Database.DBScript, newItem As BusinessItem, originalItem As BusinessItem)

    End Sub

    Private Function CopyProductDocumentItem(sourceLine As BusinessItem, quantity As Decimal) As BusinessItem
        ' Despite the array's name, each listed property that exists on the source is copied to
        ' the new line.
        Dim NotCopiedProperties As String() = {
            "PurchaseDocumentItem_PurchaseDocument_ID",
            "PurchaseDocumentItem_Product_ID",
            "PurchaseDocumentItem_ProductVariant_ID",
            "PurchaseDocumentItem_RequiresDelivery",
            "PurchaseDocumentItem_ExplicitPrizing",
            "PurchaseDocumentItem_PrizeDimension",
            "PurchaseDocumentItem_Priority_Dimension_ID",
            "PurchaseDocumentItem_Flag_Dimension_ID",
            "PurchaseDocumentItem_Project_ID",
            "PurchaseDocumentItem_ProjectTask_ID",
            "PurchaseDocumentItem_Taxcode_ID",
            "PurchaseDocumentItem_FinancialAccount_ID",
            "PurchaseDocumentItem_BusinessUnit_Dimension_ID",
            "PurchaseDocumentItem_CostUnit_ID",
            "PurchaseDocumentItem_ProfitCenter_Dimension_ID",
            "PurchaseDocumentItem_TargetDeliveryDate",
            "PurchaseDocumentItem_DeliveryDate",
            "PurchaseDocumentItem_WishDeliveryDate",
            "PurchaseDocumentItem_Description",
            "PurchaseDocumentItem_Name",
            "PurchaseDocumentItem_Name2",
            "PurchaseDocumentItem_Reference",
            "PurchaseDocumentItem_Personnel_ID",
            "PurchaseDocumentItem_Warehouse_ID",
            "PurchaseDocumentItem_SourceOffer_PurchaseDocumentItem_ID",
            "PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID",
            "PurchaseDocumentItem_SourceDeliveryNote_PurchaseDocumentItem_ID",
            "PurchaseDocumentItem_SourceRequestForQuotation_PurchaseDocumentItem_ID"}

        ' The copy uses the source line's business object, so both lines share one property set.
        Dim documentItemCopy As BusinessSuite.SalesPurchaseBase.Documents.Items.DocumentItemBase = CreateItem(sourceLine.BusinessObject.GUID, False)
        For Each name As String In NotCopiedProperties
            If sourceLine.Properties.Exists(name) Then
                documentItemCopy.Properties(name).Value = sourceLine.Properties(name).Value
            End If
        Next
        ' Every other writable property that is not prefixed PurchaseDocumentItem_ or Item_ is
        ' copied; unlisted PurchaseDocumentItem_ properties, such as delivered quantity, keep the
        ' new item's defaults.
        For Each prop As BusinessProperty In documentItemCopy.Properties.GetProperties()
            If Not prop.Name.StartsWith("PurchaseDocumentItem_") AndAlso Not prop.Name.StartsWith("Item_") AndAlso Not prop.ReadOnly Then
                prop.Value = sourceLine.Properties(prop.Name).Value
            End If
        Next
        ' Quantity, price and discount are set last, so they override anything copied above.
        documentItemCopy.Properties("PurchaseDocumentItem_Quantity").Value = quantity
        documentItemCopy.Properties("PurchaseDocumentItem_Prize").Value = sourceLine.Properties("PurchaseDocumentItem_Prize").ValueAsDecimal
        documentItemCopy.Properties("PurchaseDocumentItem_DiscountPercent").Value = sourceLine.Properties("PurchaseDocumentItem_DiscountPercent").ValueAsDecimal
        Return documentItemCopy
    End Function
#End Region

End Class
End Namespace
