' Models an assembly order business item. On creation it assigns an auto number scoped to the
' order's company, and the item grid shows each line's quantity scaled by the order quantity.
' Callable actions move the order between statuses, and the order is locked unless it carries one
' particular status. Shared helpers build a new order and its lines from a bill of material in one
' transaction, and create demand items for purchased parts, optionally replacing open ones after
' the user picks lines in an overwrite dialog. Two adapter classes expose an order to the
' warehouse receiving base types: one line books the assembled quantity at a given price, and
' Initialize must run before the order's lines or WarehouseId are used.
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Lines
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BusinessSuite.Warehouse
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.DocumentServer
Namespace Products
    ''' <summary>
    ''' Assembly order item whose workflow state lives in AssemblingDocument_Status_Dimension_ID;
    ''' editability is derived from that status in SetReadOnly, and the status-changing actions
    ''' below each end with SetReadOnly followed by Save.
    ''' </summary>
    Public Class AssemblingDocument
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' The number is assigned as soon as the item exists, and it is reassigned when the company
        ''' changes, because the counter it draws from is filtered by company.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            SetAutoNumber()
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            ' Unlike OnPropertyChanged, this lookup has no null check, so a read-only form must
            ' contain a TreeGrid named TGAssemblingDocumentItems. Only the toolbar is disabled,
            ' which blocks adding or removing lines through it while the grid still displays them.
            If (Me.ReadOnly) Then
                CType(Host.Control("TGAssemblingDocumentItems"), TreeGrid).ToolBar.Enabled = False
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' A company change recomputes the pending auto number. A quantity change refreshes the
            ' items grid, which raises the RefreshingData event handled in OnControlEvent, where
            ' TotalQuantity is recomputed from the new header quantity.
            Select Case sender.Name
                Case "AssemblingDocument_Company_ID"
                    SetAutoNumber()
                Case "AssemblingDocument_Quantity"
                    ' The Host and grid checks let a quantity change pass without touching any UI
                    ' when no form or grid is available.
                    If Host IsNot Nothing Then
                        Dim tg As TreeGrid = Host.Control("TGAssemblingDocumentItems")
                        If tg IsNot Nothing Then
                            tg.RefreshData()
                        End If
                    End If
            End Select
        End Sub

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TGAssemblingDocumentItems" Then
                Dim grid As TreeGrid = CType(sender, TreeGrid)
                ' Runs while the grid reloads its rows and only when there is at least one row.
                ' TotalQuantity is written into the grid's table, not into the line items. For
                ' example, a line quantity of 2 and an order quantity of 5 show a TotalQuantity of
                ' 10.
                If TypeOf e Is TreeGrid.RefreshingData AndAlso CType(e, TreeGrid.RefreshingData).Table.RowCount > 0 Then
                    Dim innerTable As Table = CType(e, TreeGrid.RefreshingData).Table
                    For i As Integer = 0 To innerTable.RowCount - 1
                        Dim lineQuantity As Decimal = innerTable.GetValue(i, "AssemblingDocumentItem_Quantity")
                        innerTable.SetValue(i, "TotalQuantity", lineQuantity * CDec(Properties("AssemblingDocument_Quantity").Value))
                    Next
                End If
            End If
        End Sub

#Region "_ff Function"
        ''' <summary>
        ''' Acts only on unsaved items (ID 0) whose number property is managed, so a saved order
        ''' never gets a new number. ResolveAutoNumber draws Number_Next from tbw2Numbers for the
        ''' row filtered by this property name and company. For company 7 the filter ends in
        ''' "Number_Item_ID=7". An unset company converts to 0 through CLng(Nothing).
        ''' </summary>
        Protected Overridable Sub SetAutoNumber()
            If ID = 0 Then
                Dim Number As OblaTec.BW2Browser.BusinessObjects.BusinessProperty = Properties.Item("AssemblingDocument_Number")
                If (Number.ContentType = PropertyInfo.ContentType.ctManagedValue) Then
                    Dim CompanyID As Long = CLng(Properties("AssemblingDocument_Company_ID").Value)
                    Number.ManagedValue = New ResolveAutoNumber("tbw2Numbers", "Number_Next", "Number_Filter='AssemblingDocument_Number' AND Number_Item_ID=" & CompanyID)
                    Number.AllowManagedUpdate = True
                End If
            End If
        End Sub

        'AF04 Send assembly request to warehouse
        <CallableAction()>
        Public Sub ReleaseToAssembling()
            ' The status is set before SetReadOnly so that the lock is evaluated against the new
            ' status. AfterSave runs SetReadOnly again once the save completes.
            Properties("AssemblingDocument_Status_Dimension_ID").ManagedValue = "14c85b3e-5c31-469c-91ec-c9467020eee6"
            SetReadOnly()
            Save()
        End Sub

        'AF05 Set status as editing
        <CallableAction()>
        Public Sub SetStatusEditing()
            'check if some packed lines exist
            ' then show a msgbox and interrupt the process
            Dim sqlPackedLines As String = "SELECT COUNT(*) FROM twofAssemblingDocumentsItems" &
                " JOIN terpWarehousesPlacesItems ON AssemblingDocumentItem_ID= WarehousePlaceItem_ReservedBy_AssemblingDocumentItem_ID" &
                " WHERE AssemblingDocumentItem_AssemblingDocument_ID = " & ID

            ' Counts this order's lines that are referenced as reservations by warehouse place
            ' items; any such row blocks reopening. Interactive sessions get a message box, while
            ' non-interactive callers get a BW2CancelledException so the action aborts instead of
            ' waiting on a dialog. In both cases the status is left unchanged.
            Dim packedLinesExist As Boolean = CInt(Portal.GetTableNoCacheUpdate(ReplaceSQL(sqlPackedLines, False, Nothing, False)).GetValue(0, 0)) > 0
            If packedLinesExist Then
                Dim message As String = GetCaptionByKey("AssemblingDocumentCannotBeReopenedDuePackedLines")
                If Portal.Application.Interactive Then
                    MsgBox(message, "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Else
                    Throw New BusinessObjects.BW2CancelledException(message, Nothing)
                End If
                Return
            End If

            ' After the reservation check passes, the status changes only if no demand items exist
            ' or the user answers Yes to the confirmation.
            If CheckForRequisitionNotes() Then
                Properties("AssemblingDocument_Status_Dimension_ID").ManagedValue = "37d28642-51a8-4ecf-ac1f-e77bd4d774d1"
                SetReadOnly()
                Save()
            End If
        End Sub

        'AF06 Set status as manually closed
        <CallableAction()>
        Public Sub SetEditStatus_ManuallyClosed()
            ' Same confirmation gate as SetStatusEditing, but without the warehouse reservation
            ' check.
            If (CheckForRequisitionNotes()) Then
                Properties("AssemblingDocument_Status_Dimension_ID").ManagedValue = "41ad65ab-d9f2-4450-ba23-6c35a64f3f6e"
                SetReadOnly()
                Save()
            End If
        End Sub

        ''' <summary>
        ''' Counts every demand item tied to this order, whatever its status. This differs from
        ''' GenerateRequisitionNotes, which ignores items with closedDemandStatusId. With no such
        ''' items it returns True without asking; otherwise the result is True only when the user
        ''' clicks Yes.
        ''' </summary>
        Private Function CheckForRequisitionNotes() As Boolean
            'M13-230, avoid reopening an assembly order having active request notes
            Dim requisitionSQL As String = "SELECT COUNT(*) FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_AssemblingDocument_ID = " & ID
            Dim requisitionCount As Object = Portal.GetSQLValue(requisitionSQL)
            If (CInt(requisitionCount) > 0) Then
                Dim confirmation As MessageBoxButton = MsgBox("AssemblingDocumentRequisitionNotesExist", "AssemblingDocumentRequisitionNotesExistTitle", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "")

                Return (confirmation = MessageBoxButton.Yes)
            End If

            Return True
        End Function
#End Region

        ''' <summary>
        ''' The lock is recomputed after each save because SetReadOnly depends on ID, which is 0
        ''' until the item has been stored.
        ''' </summary>
        Private Sub DocumentBase_AfterSave(sender As BusinessItem) Handles MyBase.AfterSave
            SetReadOnly()
        End Sub

        ''' <summary>
        ''' ReadOnly is cleared first so the base class recomputes the lock from scratch instead of
        ''' keeping an earlier lock. For a saved, otherwise editable order, the company is frozen,
        ''' and the whole item is locked unless its status equals the item ID resolved from the same
        ''' GUID that SetStatusEditing and GenerateAssemblingOrder assign. Unsaved orders keep
        ''' whatever the base class decides.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            MyBase.ReadOnly = False
            MyBase.SetReadOnly()
            If Not Me.ReadOnly AndAlso ID <> 0 Then
                If ID <> 0 Then
                    Properties("AssemblingDocument_Company_ID").ReadOnly = True
                End If
                If CLng(Properties("AssemblingDocument_Status_Dimension_ID").Value) <> Portal.GetItemIDbyGUID("37d28642-51a8-4ecf-ac1f-e77bd4d774d1") Then
                    MyBase.ReadOnly = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Uses the current user's personnel company and site. If either is 0, the overload below
        ''' throws ArgumentException.
        ''' </summary>
        Public Shared Function GenerateAssemblingOrder(bom As BusinessItem, quantity As Decimal) As Long
            Dim companyId As Long = Portal.CurrentInstance.User.GetPropertyValue("Personnel_Company_ID")
            Dim companySiteId As Long = Portal.CurrentInstance.User.GetPropertyValue("Personnel_CompanySite_ID")
            Return GenerateAssemblingOrder(bom, quantity, companyId, companySiteId)
        End Function

        ''' <summary>
        ''' Generate a new assembly order from a BOM for a given quantity
        ''' </summary>
        ''' <returns>The id of the newly created assembly order</returns>
        Public Shared Function GenerateAssemblingOrder(bom As BusinessItem, quantity As Decimal, companyId As Long, companySiteId As Long) As Long
            ' Both IDs are required because the header stores them and the auto number depends on
            ' the company.
            If (companyId = 0 OrElse companySiteId = 0) Then
                Throw New ArgumentException("Assembling order requires a valid company and site to be generated.")
            End If
            Dim document As AssemblingDocument = Nothing
            ' All inserts go into one script that opens a transaction and commits on Execute, so
            ' the header and its lines are stored together or not at all.
            Using dbs As DBScript = Portal.CurrentInstance.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()

                document = Portal.CurrentInstance.CreateItem("cd665ae5-aa06-4402-b7fe-d2f8943d05ca", False)
                document.Properties("AssemblingDocument_Company_ID").Value = companyId
                document.Properties("AssemblingDocument_CompanySite_ID").Value = companySiteId
                document.Properties("AssemblingDocument_Personnel_ID").Value = Portal.CurrentInstance.User.ID
                document.Properties("AssemblingDocument_Date").Value = DateTime.Now.Date
                document.Properties("AssemblingDocument_BillOfMaterial_Product_ID").Value = bom.ID
                document.Properties("AssemblingDocument_BillOfMaterial_ProductVariant_ID").Value = bom.ID
                document.Properties("AssemblingDocument_Unit_ID").Value = bom.Properties("Product_Unit_ID").Value
                document.Properties("AssemblingDocument_Warehouse_ID").Value = bom.Properties("ProductVariant_Warehouse_ID").Value
                document.Properties("AssemblingDocument_Quantity").Value = quantity
                document.Properties("AssemblingDocument_Status_Dimension_ID").ManagedValue = "37d28642-51a8-4ecf-ac1f-e77bd4d774d1"
                ' The header is only queued here. Its database ID is unknown until the script
                ' runs, so each line references it through ResolveID(document.UniqueId).
                document.SaveToDBScript(dbs, False)

                ' Now the lines.
                Dim query As String = "SELECT BillOfMaterialItem_ID, BillOfMaterialItem_Product_ID, BillOfMaterialItem_ProductVariant_ID"
                query &= ", BillOfMaterialItem_Quantity, BillOfMaterialItem_Unit_ID FROM twofBillOfMaterialsItems"
                query &= " WHERE BillOfMaterialItem_Parent_Product_ID = " & bom.ID & " ORDER BY BillOfMaterialItem_NodeOrder"
                Dim bomLines As OblaTec.BW2Browser.Tools.Table = Portal.CurrentInstance.GetTableNoCacheUpdate(query)
                If (bomLines IsNot Nothing) AndAlso (bomLines.RowCount > 0) Then
                    For ri As Integer = 0 To bomLines.RowCount - 1
                        Dim line As AssemblingDocumentItem = document.CreateItem("8df7a87b-a9b4-4c5e-a724-240f45e936d6", False)
                        line.Properties("AssemblingDocumentItem_AssemblingDocument_ID").Value = New ResolveID(document.UniqueId)
                        line.Properties("AssemblingDocumentItem_NodeOrder").Value = ri
                        line.Properties("AssemblingDocumentItem_Product_ID").Value = CLng(bomLines.GetValue(ri, "BillOfMaterialItem_Product_ID"))
                        line.Properties("AssemblingDocumentItem_ProductVariant_ID").Value = CLng(bomLines.GetValue(ri, "BillOfMaterialItem_ProductVariant_ID"))

                        ' The line keeps the per-unit BOM quantity. The order total is formed
                        ' later by multiplying by the header quantity, both in the items grid and
                        ' in GenerateRequisitionNotes.
                        Dim lineQuantity As Decimal = bomLines.GetValue(ri, "BillOfMaterialItem_Quantity")
                        line.Properties("AssemblingDocumentItem_Quantity").Value = lineQuantity
                        line.Properties("AssemblingDocumentItem_Unit_ID").Value = CLng(bomLines.GetValue(ri, "BillOfMaterialItem_Unit_ID"))
                        line.SaveAndCloseToDBScript(dbs, False)
                    Next
                End If

                ' The header is closed into the script only after all its lines are queued.
                ' Execute then runs the whole transaction.
                document.CloseToDBScript(dbs)
                dbs.Execute()
            End Using
            ' The new ID is looked up by the item's GUID after the script has run, since the
            ' insert happened inside the script.
            Return Portal.CurrentInstance.GetItemIDbyGUID(document.GUID)
        End Function

        ''' <summary>
        ''' To generate missing required requisition notes
        ''' </summary>
        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Sub GenerateRequisitionNotes(aci As ActionCallerInfo)
            If aci.RelatedItemIDRange.Length > 0 Then
                Dim closedDemandStatusId As Long = Portal.CurrentInstance.GetItemIDbyGUID("6c90012a-72b5-49f7-a846-216ab5aea962")

                ' Collects the order line IDs of demand items of this business object that belong
                ' to the selected orders and whose status is not closedDemandStatusId.
                Dim openRequisitionQuery As String = "SELECT ProductVariantDemandItem_AssemblingDocumentItem_ID FROM terpProductsVariantsDemandsItems"
                openRequisitionQuery &= " WHERE ProductVariantDemandItem_BOID = " & Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64")
                openRequisitionQuery &= " AND ProductVariantDemandItem_AssemblingDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")"
                openRequisitionQuery &= " AND ProductVariantDemandItem_Status_Dimension_ID <> " & closedDemandStatusId
                Dim openPurchaseRequisitionTable As Table = Portal.CurrentInstance.GetTable(openRequisitionQuery)
                Dim lineIdsToOverwrite As List(Of Long) = Nothing

                Dim assemblingDocumentItemIdsWithOpenRequisition As New List(Of Long)
                ' The overwrite dialog is shown only when open demand items exist. It is scoped to
                ' the selected orders through the two reference column names. lineIdsToOverwrite
                ' stays Nothing when no dialog is shown.
                If openPurchaseRequisitionTable IsNot Nothing AndAlso openPurchaseRequisitionTable.RowCount > 0 Then

                    Dim overwrite As BusinessItem = Portal.CurrentInstance.CreateItem("d7333637-e665-46e2-ad09-f67b365222db", False)
                    overwrite.Properties("Runtime_WhereDocumentIdIn").Value = aci.RelatedItemIDRange
                    overwrite.Properties("Runtime_DocumentReferenceColumnName").Value =
                        "ProductVariantDemandItem_AssemblingDocument_ID"
                    overwrite.Properties("Runtime_DocumentItemReferenceColumnName").Value =
                        "ProductVariantDemandItem_AssemblingDocumentItem_ID"
                    overwrite.ShowDialog()

                    lineIdsToOverwrite = CType(overwrite, SalesPurchaseBase.Documents.OverwritePurchaseProposals).
                        OverwriteProposalsForDocumentItemIds

                    For rowIndex As Integer = 0 To openPurchaseRequisitionTable.RowCount - 1
                        Dim assemblingDocumentItemId As Long = openPurchaseRequisitionTable.GetValue(rowIndex, 0)
                        ' Rows whose demand item carries no order line ID (0) are not added to the
                        ' skip list.
                        If assemblingDocumentItemId <> 0 Then
                            If Not lineIdsToOverwrite.Contains(assemblingDocumentItemId) Then
                                assemblingDocumentItemIdsWithOpenRequisition.Add(assemblingDocumentItemId)
                            End If
                        End If
                    Next
                End If

                ' Only lines whose variant has ProductVariant_PartPurchase = 1 and
                ' ProductVariant_RequiresDisposition = 0 get demand items. The warehouse falls
                ' back from the line to the order header through COALESCE.
                Dim assemblingItemsQuery As String = "SELECT AssemblingDocument_ID, AssemblingDocument_CompanySite_ID, AssemblingDocument_Quantity "
                assemblingItemsQuery &= ", AssemblingDocumentItem_ID, AssemblingDocumentItem_Quantity, ProductVariant_ID"
                assemblingItemsQuery &= ", COALESCE(AssemblingDocumentItem_Warehouse_ID, AssemblingDocument_Warehouse_ID) AS AssemblingDocumentItem_Warehouse_ID"
                assemblingItemsQuery &= " FROM twofAssemblingDocumentsItems "
                assemblingItemsQuery &= "INNER JOIN twofAssemblingDocuments ON AssemblingDocumentItem_AssemblingDocument_ID = AssemblingDocument_ID "
                assemblingItemsQuery &= "INNER JOIN terpProductsVariants ON AssemblingDocumentItem_ProductVariant_ID = ProductVariant_ID "
                assemblingItemsQuery &= "WHERE ProductVariant_PartPurchase = 1 "
                assemblingItemsQuery &= "AND ProductVariant_RequiresDisposition = 0 "
                assemblingItemsQuery &= "AND AssemblingDocument_ID IN (" & TextConverter.Join(aci.RelatedItemIDRange, ",") & ")"
                Dim assemblingItemsTable As Table = Portal.CurrentInstance.GetTable(assemblingItemsQuery)

                If assemblingItemsTable IsNot Nothing AndAlso assemblingItemsTable.RowCount > 0 Then
                    ' Deletions of overwritten items and creation of new ones share one
                    ' transaction, so a failure leaves the old demand items in place.
                    Using dbs As DBScript = Portal.CurrentInstance.CreateDBScript()
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()

                        ' With the null-conditional operator, a Nothing list compares as Nothing,
                        ' which If treats as False, so no deletion is queued when the dialog was
                        ' not shown.
                        If lineIdsToOverwrite?.Count > 0 Then
                            Dim whereClause As String = TextConverter.Join(lineIdsToOverwrite.ToArray(), ",")
                            Dim getDeletedReqNoteIds As String = "SELECT ProductVariantDemandItem_ID FROM terpProductsVariantsDemandsItems "
                            ' For every line the user chose to overwrite, its open requisition
                            ' notes are deleted and regenerated below; closed ones stay.
                            getDeletedReqNoteIds &= "WHERE ProductVariantDemandItem_AssemblingDocumentItem_ID IN (" & whereClause & ")"
                            ' The IDs are captured into the DeletedReqNoteIds result set inside
                            ' the script, and the conditional block deletes only when that set is
                            ' non-empty. @1 and @2 bind the demand business object ID and
                            ' closedDemandStatusId.
                            dbs.AddSelect("DeletedReqNoteIds", getDeletedReqNoteIds & " AND ProductVariantDemandItem_BOID = @1 AND ProductVariantDemandItem_Status_Dimension_ID <> @2", Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64"), closedDemandStatusId)
                            dbs.AddIf(DBCondition.NonEmpty, "DeletedReqNoteIds")
                            dbs.AddDeleteItemsUnchecked("SELECT ProductVariantDemandItem_ID FROM terpProductsVariantsDemandsItems WHERE ProductVariantDemandItem_ID IN ([{ForEach.ResultSet.DeletedReqNoteIds.ProductVariantDemandItem_ID}])", Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64"))
                            dbs.AddEndIf()
                            'BEGIN M13-4215
                            Portal.CurrentInstance.PostServerEvent(dbs, ServerEventEnum.DeleteEvent, "[{ForEach.ResultSet.DeletedReqNoteIds.ProductVariantDemandItem_ID}]",
                                                            CStr(Portal.CurrentInstance.GetItemIDbyGUID("66c94855-c8b0-4d1c-a9bd-0e6f43237f64")), Long.MaxValue, Long.MaxValue,
                                                            "", "")
                            'END M13-4215
                        End If

                        Dim requisitionNotePurchasePartsDimensionId As Long = Portal.CurrentInstance.GetItemIDbyGUID("9866e74f-164d-415a-b2b3-9936969cce57")
                        Dim workflowStatusAwaitingPurchaseDimensionId As Long = Portal.CurrentInstance.GetItemIDbyGUID("3409b078-df0f-4c31-9d4c-f1c82fb2a2df")

                        ' Each candidate line not on the skip list gets a new demand item. An
                        ' overwritten line's old open items are removed earlier in the same
                        ' script, so the new item replaces them.
                        For workingIndex As Integer = 0 To assemblingItemsTable.RowCount - 1
                            Dim assemblingDocumentItemId As Long = assemblingItemsTable.GetValue(workingIndex, "AssemblingDocumentItem_ID")
                            If assemblingDocumentItemIdsWithOpenRequisition Is Nothing OrElse (assemblingDocumentItemIdsWithOpenRequisition IsNot Nothing AndAlso Not assemblingDocumentItemIdsWithOpenRequisition.Contains(assemblingDocumentItemId)) Then
                                Dim allocationItem As BusinessItem = Portal.CurrentInstance.CreateItem("66c94855-c8b0-4d1c-a9bd-0e6f43237f64", True)
                                allocationItem.Properties("ProductVariantDemandItem_CompanySite_ID").ManagedValue = CLng(assemblingItemsTable.GetValue(workingIndex, "AssemblingDocument_CompanySite_ID"))
                                allocationItem.Properties("ProductVariantDemandItem_ProductVariant_ID").ManagedValue = CLng(assemblingItemsTable.GetValue(workingIndex, "ProductVariant_ID"))

                                ' The demand quantity is the per-unit line quantity times the
                                ' order quantity; for example, 3 per unit on an order of 4 yields
                                ' 12.
                                Dim requiredQuantityForOneProduction As Decimal = assemblingItemsTable.GetValue(workingIndex, "AssemblingDocumentItem_Quantity")
                                Dim productionQuantity As Decimal = assemblingItemsTable.GetValue(workingIndex, "AssemblingDocument_Quantity")

                                allocationItem.Properties("ProductVariantDemandItem_Quantity").ManagedValue = requiredQuantityForOneProduction * productionQuantity
                                allocationItem.Properties("ProductVariantDemandItem_Personnel_ID").ManagedValue = Portal.CurrentInstance.User.ID
                                allocationItem.Properties("ProductVariantDemandItem_Status_Dimension_ID").ManagedValue = workflowStatusAwaitingPurchaseDimensionId
                                allocationItem.Properties("ProductVariantDemandItem_Warehouse_ID").ManagedValue = CLng(assemblingItemsTable.GetValue(workingIndex, "AssemblingDocumentItem_Warehouse_ID"))
                                allocationItem.Properties("ProductVariantDemandItem_Type_Dimension_ID").ManagedValue = requisitionNotePurchasePartsDimensionId
                                allocationItem.Properties("ProductVariantDemandItem_AssemblingDocument_ID").ManagedValue = CLng(assemblingItemsTable.GetValue(workingIndex, "AssemblingDocument_ID"))

                                allocationItem.Properties("ProductVariantDemandItem_AssemblingDocumentItem_ID").ManagedValue = assemblingDocumentItemId
                                allocationItem.SaveAndCloseToDBScript(dbs, False)
                            End If
                        Next

                        ' Nothing is written until Execute, which commits the deletions and
                        ' inserts together.
                        dbs.Execute()
                    End Using
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Presents an assembly order to the warehouse receiving base as an order with exactly one
    ''' line, the assembled BOM variant.
    ''' </summary>
    Public Class AssemblingDocumentReceiveOnWarehouseOrder
        Inherits BusinessSuite.Warehouse.ReceiveOnWarehouse.Order

        ''' <summary>
        ''' The order being received; it supplies every ID and quantity exposed here.
        ''' </summary>
        Private _assemblingDocument As AssemblingDocument

        ''' <summary>
        ''' One row of product flags for the BOM variant, filled by Initialize. WarehouseId reads it
        ''' as a fallback, and the line uses it for its flags.
        ''' </summary>
        Private productInfo As Table

        ''' <summary>
        ''' Price handed to the single line in Initialize.
        ''' </summary>
        Private priceToBookToStock As Decimal

        Public Sub New(document As AssemblingDocument, priceToBookToStock As Decimal)
            Me._assemblingDocument = document
            Me.priceToBookToStock = priceToBookToStock
        End Sub

        ''' <summary>
        ''' Reads the BOM variant's receiving flags. The inner join on calculated prices means a
        ''' variant with no calculated price row also yields no rows and raises the not-found
        ''' exception. A variant that is not warehouse managed is rejected with a translated message
        ''' plus its ID.
        ''' </summary>
        Public Sub Initialize()
            _lines = New List(Of ReceiveOnWarehouse.Line)
            Dim bomId = _assemblingDocument.Properties("AssemblingDocument_BillOfMaterial_ProductVariant_ID").ValueAsInt64
            Dim productInfoQuery = String.Format(
                "SELECT ProductVariant_WarehousePlaceManaged, ProductVariant_RequireChargeNumbers
, ProductVariant_RequireSerialNumbers, ProductVariant_RequiresIncomingControl, ProductVariant_Warehouse_ID, ProductVariant_WarehouseManaged
FROM terpProductsVariants
JOIN twofProductsVariantsCalculatedPrices ON ProductVariantCalculatedPrice_ID = ProductVariant_ID
LEFT JOIN twofInventoryPriceCalculations ON ProductVariantCalculatedPrice_InventoryPriceCalculation_ID = InventoryPriceCalculation_ID
WHERE ProductVariant_ID = {0}",
                bomId)
            productInfo = Portal.CurrentInstance.GetTableNoCacheUpdate(productInfoQuery)
            If productInfo Is Nothing OrElse productInfo.RowCount = 0 Then
                Throw New Exception("Bill of Material, to which the assembly order refers, has not been found. id = [" & bomId & "]")
            End If
            If Not productInfo.GetValueAsBoolean(0, "ProductVariant_WarehouseManaged") Then
                Throw New Exception(Portal.CurrentInstance.Translation.GetFieldCurrentCaption("AssemblingDocumentBomIsNotWarehouseManaged", "") & " id = [" & bomId & "]")
            End If

            ' Exactly one line is created, priced with the value passed to the constructor.
            Dim line = New AssemblingDocumentReceiveOnWarehouseOrderLine(_assemblingDocument, productInfo)
            line.SetPrice(priceToBookToStock)
            _lines.Add(line)
        End Sub

        ''' <summary>
        ''' Order and line both report the assembly order's own ID, since the order has a single
        ''' line.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Long
            Get
                Return _assemblingDocument.ID
            End Get
        End Property

        Public Overrides ReadOnly Property Boid As Long
            Get
                Return _assemblingDocument.BusinessObject.ID
            End Get
        End Property

        ''' <summary>
        ''' No contact is associated with an assembly order, so 0 is returned.
        ''' </summary>
        Public Overrides ReadOnly Property AccountContactId As Long
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Resolved through the cache from the Company_Account_ID of the order's company.
        ''' </summary>
        Public Overrides ReadOnly Property AccountId As Long
            Get
                Return Portal.CurrentInstance.Cache.GetItemID(CompanyId, "[{Company_Account_ID}]")
            End Get
        End Property

        Public Overrides ReadOnly Property CompanyId As Long
            Get
                Return _assemblingDocument.Properties("AssemblingDocument_Company_ID").Value
            End Get
        End Property

        Public Overrides ReadOnly Property CompanySiteId As Long
            Get
                Return _assemblingDocument.Properties("AssemblingDocument_CompanySite_ID").Value
            End Get
        End Property

        ''' <summary>
        ''' Bookings use the currency of the order's company.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyId As Long
            Get
                Return CurrencyCalculatorFactory.Instance.GetCompanyCurrency(CompanyId).Id
            End Get
        End Property

        ''' <summary>
        ''' Called with the caller's receiving script, so the status update to the
        ''' AssemblyOrderStatusClosed dimension and its update server event commit together with the
        ''' stock booking.
        ''' </summary>
        Public Overrides Sub Update(dbs As OblaTec.BW2Browser.Database.DBScript)
            Dim sql = "UPDATE twofAssemblingDocuments SET AssemblingDocument_Status_Dimension_ID="
            sql = sql & Nortavex.Business.Constants.Products.Dimensions.AssemblyOrderStatusClosed.Id
            sql = sql & " WHERE AssemblingDocument_ID=" & _assemblingDocument.ID
            dbs.AddSQL(sql)
            dbs.Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, _assemblingDocument.ID, _assemblingDocument.BusinessObject.ID, dbs.Portal.User.ID, Long.MaxValue, "", "")
        End Sub

        ''' <summary>
        ''' Prefers the order's warehouse. When that is 0, it falls back to the BOM variant's
        ''' default warehouse from productInfo, which is only filled once Initialize has run.
        ''' </summary>
        Public Overrides ReadOnly Property WarehouseId As Long
            Get
                Dim result As Long = CLng(_assemblingDocument.Properties("AssemblingDocument_Warehouse_ID").Value)
                If (result = 0) Then
                    result = CLng(productInfo.GetValue(0, "ProductVariant_Warehouse_ID"))
                End If
                Return result
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The single line of AssemblingDocumentReceiveOnWarehouseOrder, reading quantity and product
    ''' from the order header and its flags from the productInfo row.
    ''' </summary>
    Public Class AssemblingDocumentReceiveOnWarehouseOrderLine
        Inherits ReceiveOnWarehouse.Line

        Private _assemblingDocument As AssemblingDocument

        Private _productInfo As Table

        Private _price As Decimal

        Public Sub New(order As AssemblingDocument, productInfo As Table)
            _assemblingDocument = order
            _productInfo = productInfo
        End Sub

        Public Overrides ReadOnly Property ArrivalItemRefOrderLineColumnName As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property Id As Long
            Get
                Return _assemblingDocument.ID
            End Get
        End Property

        ''' <summary>
        ''' Constant 1, since there is only one line.
        ''' </summary>
        Public Overrides ReadOnly Property NodeOrder As Decimal
            Get
                Return 1
            End Get
        End Property

        Public Overrides ReadOnly Property Price As Decimal
            Get
                Return _price
            End Get
        End Property

        ''' <summary>
        ''' Set by the order's Initialize before the line is added.
        ''' </summary>
        Public Sub SetPrice(newPrice As Decimal)
            _price = newPrice
        End Sub

        Public Overrides ReadOnly Property ProductHasSerialNumbers As Boolean
            Get
                Return _productInfo.GetValue(0, "ProductVariant_RequireSerialNumbers")
            End Get
        End Property

        Public Overrides ReadOnly Property ProductId As Long
            Get
                Return _assemblingDocument.Properties("AssemblingDocument_BillOfMaterial_Product_ID").ValueAsInt64
            End Get
        End Property

        ''' <summary>
        ''' Returns True when any of the four flags is set: place managed, charge numbers, serial
        ''' numbers or incoming control.
        ''' </summary>
        Public Overrides ReadOnly Property ProductRequiresControlByReceiving As Boolean
            Get
                Return CBool(_productInfo.GetValue(0, "ProductVariant_WarehousePlaceManaged")) OrElse CBool(_productInfo.GetValue(0, "ProductVariant_RequireChargeNumbers")) OrElse CBool(_productInfo.GetValue(0, "ProductVariant_RequireSerialNumbers")) OrElse CBool(_productInfo.GetValue(0, "ProductVariant_RequiresIncomingControl"))
            End Get
        End Property

        Public Overrides ReadOnly Property ProductVariantId As Long
            Get
                Return _assemblingDocument.Properties("AssemblingDocument_BillOfMaterial_ProductVariant_ID").Value
            End Get
        End Property

        ''' <summary>
        ''' The full order quantity is received, and CancelledQuantity is always 0.
        ''' </summary>
        Public Overrides ReadOnly Property Quantity As Decimal
            Get
                Return _assemblingDocument.Properties("AssemblingDocument_Quantity").Value
            End Get
        End Property

        Public Overrides ReadOnly Property CancelledQuantity As Decimal
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Warehouse place items link back to this order through this column, the same column
        ''' SetStatusEditing's reservation check does not use, which joins on the reserved-by line
        ''' ID instead.
        ''' </summary>
        Public Overrides ReadOnly Property WarehouseItemRefOrderLineColumnName As String
            Get
                Return "WarehousePlaceItem_Order_AssemblingDocument_ID"
            End Get
        End Property

    End Class

End Namespace
