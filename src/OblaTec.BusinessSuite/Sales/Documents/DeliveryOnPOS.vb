' Shows the lines of the parent invoice or delivery note for packing from the warehouse and lets
' the user confirm the delivery. After each grid refresh, Runtime_Quantity is set to the quantity
' still to deliver and the packing status is recomputed from it. The Complete button is enabled
' only while that status is Packed. Pack-all and unpack-all send every grid line through automatic
' packing, one transaction per line. CompleteDelivery stores the final status for GetPackingStatus
' before returning Ok.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.Warehouse

Namespace Sales.Documents
    Public Class DeliveryOnPOS
        Inherits OverviewOrdersDispatchBase
        Private mTreeGrid As TreeGrid = Nothing
        ''' <summary>
        ''' Holds the last result of CalculatePackingStatus. GetPackingStatus returns None until the
        ''' first calculation.
        ''' </summary>
        Private mPackingStatus As PackingStatus

        ''' <summary>
        ''' The packing document type follows the parent's business object, invoice or delivery
        ''' note. Any other parent throws NotImplementedException.
        ''' </summary>
        Protected Overrides Function GetPackingDocument(ByVal docId As Int64, ByVal lineIds As IEnumerable(Of Long)) As PackingDocument
            Dim packingDoc As PackingDocument
            If Parent.BusinessObject.ID = Nortavex.Business.Constants.Sales.Objects.Invoice.Id Then
                packingDoc = New InvoicePackingDocument(Parent, lineIds)
            ElseIf Parent.BusinessObject.ID = Nortavex.Business.Constants.Sales.Objects.DeliveryNote.Id Then
                packingDoc = New DeliveryNotePackingDocument(Parent, lineIds)
            Else
                Throw New NotImplementedException
            End If
            Return packingDoc
        End Function

        ''' <summary>
        ''' The property is added before the base OnCreate runs, so it already exists during the
        ''' base setup.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            Properties.Add("Runtime_Source_Item_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID)
            MyBase.OnCreate()
        End Sub

        ''' <summary>
        ''' The grid is fetched after the base layout has created the controls. Complete starts
        ''' disabled until the first AfterRefreshingData recomputes the status.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            mTreeGrid = CType(Host.Control(TGDocumentItemsControlName), OblaTec.BW2Browser.Controls.TreeGrid)
            mTreeGrid.EnableActions = False
            CType(Host.Control("btnCompleteDelivery"), OblaTec.BW2Browser.Controls.Button).Enabled = False
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Select Case sender.Name
                Case "btnGetAllFromWarehouse"
                    If e.Name = "Click" Then
                        PackAllDocumentItems()
                    End If
                Case "btnUndoGetAllFromWarehouse"
                    If e.Name = "Click" Then
                        UnpackAllDocumentItems()
                    End If
                Case "btnCompleteDelivery"
                    If e.Name = "Click" Then
                        CompleteDelivery()
                    End If
                ' To-deliver quantities are recomputed before the button state, because the status
                ' calculation reads Runtime_Quantity.
                Case TGDocumentItemsControlName
                    If e.Name = "AfterRefreshingData" Then
                        SetQuantityToDeliver()
                        UpdateButtonState()
                    End If
            End Select
        End Sub

        Public Function GetPackingStatus() As PackingStatus
            Return mPackingStatus
        End Function

        ''' <summary>
        ''' Walks the rows with a running status. A row with nothing left makes it Packed, unless
        ''' earlier rows were NotPacked. A row with quantity left makes it NotPacked, unless
        ''' something was already delivered on it or earlier rows were Packed. Either conflict gives
        ''' PartlyPacked and stops the loop. Example: rows left 0, 0, 3 give Packed, Packed, then
        ''' PartlyPacked. An empty grid stays None.
        ''' </summary>
        Private Function CalculatePackingStatus() As PackingStatus
            Dim status As PackingStatus = PackingStatus.None
            For packingRow As Int32 = 0 To mTreeGrid.InnerTable.RowCount - 1
                If CDec(mTreeGrid.InnerTable.GetValue(packingRow, "Runtime_Quantity")) = 0 Then ' in warehouse nicht Menge eingetrage
                    If status = PackingStatus.NotPacked Then
                        status = PackingStatus.PartlyPacked
                        Exit For
                    Else
                        status = PackingStatus.Packed
                    End If
                Else
                    If CDec(mTreeGrid.InnerTable.GetValue(packingRow, "SalesDocumentItem_Delivered_Quantity")) <> 0 OrElse status = PackingStatus.Packed Then
                        ' in warehouse menge eingetragen, delivery aber nicht erledigt
                        status = PackingStatus.PartlyPacked
                        Exit For
                    Else
                        status = PackingStatus.NotPacked
                    End If
                End If
            Next
            mPackingStatus = status
            Return status
        End Function

        ''' <summary>
        ''' Quantity minus delivered: ordered 5 and delivered 2 gives 3. A result of 0 counts as
        ''' packed in CalculatePackingStatus.
        ''' </summary>
        Private Sub SetQuantityToDeliver()
            For packingRow As Int32 = 0 To mTreeGrid.InnerTable.RowCount - 1
                mTreeGrid.InnerTable.SetValue(packingRow, "Runtime_Quantity", CDec(mTreeGrid.InnerTable.GetValue(packingRow, "SalesDocumentItem_Quantity")) - _
                                    CDec(mTreeGrid.InnerTable.GetValue(packingRow, "SalesDocumentItem_Delivered_Quantity")))
            Next
        End Sub


        Public Overrides Sub UndoGetFromWarehouse()
            MyBase.UndoGetFromWarehouse()
            UpdateButtonState()
        End Sub

        Protected Overrides Sub GetFromWarehouse()
            MyBase.GetFromWarehouse()
            UpdateButtonState()
        End Sub

        ''' <summary>
        ''' Each line gets its own script and transaction, so an exception leaves the earlier lines
        ''' unpacked and committed. The document is closed either way, but the button state is then
        ''' not updated.
        ''' </summary>
        Protected Overridable Sub UnpackAllDocumentItems()
            Dim multiplePacking As AutomaticPacking = GetMultipleItemPacking()
            Dim doc As PackingDocument = GetPackingDocument(Parent.ID, GetAllDocumentItemIds)
            Try
                For Each line As PackingDocument.PackingDocumentItem In doc.DocumentItems
                    Using script As DBScript = Portal.CreateDBScript()
                        script.AddBeginTransaction()
                        script.AddCommitAllTransactionsOnExecute()
                        multiplePacking.UnpackDocumentItemToDBScript(script, line)
                        script.Execute()
                    End Using
                Next
            Finally
                doc.Close()
            End Try
            UpdateButtonState()
        End Sub

        ''' <summary>
        ''' Uses the same per-line transactions as unpacking. A cancellation is ignored, and a
        ''' shortage shows a translated message with the product variant and the required quantity.
        ''' In both cases earlier lines stay committed and the button state is still updated. Other
        ''' exceptions propagate.
        ''' </summary>
        Protected Overridable Sub PackAllDocumentItems()
            Dim multiplePacking As AutomaticPacking = GetMultipleItemPacking()
            Try
                Dim doc As PackingDocument = GetPackingDocument(Parent.ID, GetAllDocumentItemIds)
                Try
                    For Each line As PackingDocument.PackingDocumentItem In doc.DocumentItems
                        Using script As DBScript = Portal.CreateDBScript()
                            script.AddBeginTransaction()
                            script.AddCommitAllTransactionsOnExecute()
                            multiplePacking.PackDocumentItemToDBScript(script, line)
                            script.Execute()
                        End Using
                    Next
                Finally
                    doc.Close()
                End Try
            Catch ex As CancelledPackingException
                ' Canceled, don't do anything
            Catch ex As InsufficientQuantityPackingException
                Dim errorMessage As New Nortavex.LocalizableMessage("MissingWarehouseItem", "inventory for product or variant [{productVariant:Medium}] is insufficient to pack the required quantity of [{requiredQuantity:f4}]")
                errorMessage.SetDecimal("requiredQuantity", ex.RequiredQuantity)
                errorMessage.SetId("productVariant", ex.WarehouseItems.ProductVariantId)
                MsgBox(LocalizableMessageTranslator.Translate(errorMessage))
            End Try
            UpdateButtonState()
        End Sub

        ''' <summary>
        ''' Returns one ID per grid row, in row order, via GetOrderLineId. These become the line IDs
        ''' of the packing document.
        ''' </summary>
        Protected Function GetAllDocumentItemIds() As Long()
            Dim table As Tools.Table = CType(Host.Control(TGDocumentItemsControlName), TreeGrid).InnerTable
            Dim allIds As New List(Of Long)
            For row As Int32 = 0 To table.RowCount - 1
                Dim orderLineId As Int64 = GetOrderLineId(table, row)
                allIds.Add(orderLineId)
            Next
            Return allIds.ToArray
        End Function

        ''' <summary>
        ''' An empty grid gives None, which keeps the button disabled.
        ''' </summary>
        Private Sub UpdateButtonState()
            CType(Host.Control("btnCompleteDelivery"), OblaTec.BW2Browser.Controls.Button).Enabled = (CalculatePackingStatus() = PackingStatus.Packed)
        End Sub

        ''' <summary>
        ''' Recalculates so that GetPackingStatus reflects the grid at the moment Ok is returned.
        ''' </summary>
        Private Sub CompleteDelivery()
            CalculatePackingStatus()
            DialogResult = BusinessItem.BW2DialogResult.Ok
        End Sub

        Public Enum PackingStatus
            None
            Packed
            NotPacked
            PartlyPacked
        End Enum

    End Class
End Namespace
