' Runs order dispatch from a screen with two grids: one lists orders and the other lists their
' item lines. Menu actions either pack and unpack those lines against warehouse stock, or only
' adjust their delivered quantity. When the items grid refreshes, each row gets runtime flags for
' "fully delivered" and "stock shortage". Those flags and the per-line quantities decide which
' menu items are enabled when a context menu opens. A menu click turns the selection into a map of
' order id to line ids, opens a packing document per order, and writes each line through its own
' database script and transaction. The row readers, the query and the factory methods are
' overridable, so derived screens can map other columns, documents or packing strategies.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports System.Collections.Generic
Imports OblaTec.BW2Global
Imports System.Linq


Namespace Warehouse
   ''' <summary>
   ''' Abstract base; derived screens supply the host form and may override the column readers and
   ''' factories below.
   ''' </summary>
   Public MustInherit Class OverviewOrdersDispatchBase
      Inherits BusinessSuiteBase

#Region "Constants"

#End Region

#Region "Constructor"

#End Region

#Region "Life-cycle"

      ''' <summary>
      ''' Name of the orders grid; the whole-order actions read their selection from it.
      ''' </summary>
      Protected Overridable ReadOnly Property TGDocumentControlName As String
         Get
            Return "TreeGridSearchResult"
         End Get
      End Property

      ''' <summary>
      ''' Name of the item-lines grid; it hosts the context menu, and its refreshed table receives
      ''' the runtime columns.
      ''' </summary>
      Protected Overridable ReadOnly Property TGDocumentItemsControlName As String
         Get
            Return "TGSalesDocumentItems"
         End Get
      End Property

      ''' <summary>
      ''' Four line-level actions are bound to the items grid's context menu; the two whole-order
      ''' actions are only registered as menu items, with no controller on that grid.
      ''' </summary>
      Protected Overrides Sub OnCreate()
         MyBase.OnCreate()
         'Add main menu items
         Menus.Add("GetFromWarehouse", "GetFromWarehouse", "warehouseplaceitem_get")
         AddMenuItemController("GetFromWarehouse", TGDocumentItemsControlName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu)
         Menus.Add("UndoGetFromWarehouse", "UndoGetFromWarehouse", "LogWarehouseStockpickUndoItem")
         AddMenuItemController("UndoGetFromWarehouse", TGDocumentItemsControlName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu)
         Menus.Add("UpdateDeliveredQuantity", "UpdateDeliveredQuantity", "warehouseplaceitem_get")
         AddMenuItemController("UpdateDeliveredQuantity", TGDocumentItemsControlName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu)
         Menus.Add("ResetDeliveredQuantity", "ResetDeliveredQuantity", "undo")
         AddMenuItemController("ResetDeliveredQuantity", TGDocumentItemsControlName, "Custom", BusinessItem.MenuItemControllerType.ContextMenu)
         Menus.Add("GetAllFromWarehouse", "GetAllFromWarehouse", "warehouseplaceitem_get")
         Menus.Add("UndoGetAllFromWarehouse", "UndoGetAllFromWarehouse", "LogWarehouseStockpickUndoWhole")
      End Sub

      Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
         MyBase.OnControlEvent(sender, e)
         ' Every tree grid context menu event recomputes the enabled states, so they match the
         ' selection at the moment the menu opens.
         If TypeOf e Is Controls.TreeGrid.OnShowContextMenu Then
            UpdateMenuItems()
         End If
         If sender.Name = TGDocumentItemsControlName Then
            Dim tg = DirectCast(sender, Controls.TreeGrid)
            ' Runs only when the grid's current inner table already has rows; the flags are
            ' written into the incoming table carried by the event, not into the inner table.
            If TypeOf e Is Controls.TreeGrid.RefreshingData AndAlso
                  tg.InnerTable.RowCount > 0 Then
               Dim t = DirectCast(e, Controls.TreeGrid.RefreshingData).Table
               'Check column availability
               If Not t.Columns.Exists("Runtime_Quantity") Then t.Columns.Add("Runtime_Quantity", DataTypeEnum.tDecimal)
               If Not t.Columns.Exists("Runtime_Delivered") Then t.Columns.Add("Runtime_Delivered", DataTypeEnum.tBoolean)
               If Not t.Columns.Exists("Runtime_Shortage") Then t.Columns.Add("Runtime_Shortage", DataTypeEnum.tBoolean)

               For i As Integer = 0 To t.RowCount - 1
                  Dim bookedQuantity = GetOrderLineBookedQuantity(t, i)
                  Dim quantity = GetOrderLineQuantity(t, i)
                  Dim availableQuantity = GetOrderLineAvailableQuantity(t, i)
                  ' Example: quantity 10, booked 4 and available 5 give a shortage of 6, which
                  ' exceeds 5, so Runtime_Shortage is True and Runtime_Delivered is False; with
                  ' booked 12 the shortage clamps to 0 and the line counts as delivered.
                  Dim shortageQuantity = Math.Max(quantity - bookedQuantity, 0)
                  t.SetValue(i, "Runtime_Delivered", bookedQuantity >= quantity)
                  t.SetValue(i, "Runtime_Shortage", shortageQuantity > availableQuantity)
               Next
            End If
         End If
      End Sub

      ''' <summary>
      ''' Row readers convert raw cell values; a DBNull or non-numeric cell makes the conversion
      ''' throw, so an override must name a column present in the table it is given.
      ''' </summary>
      Protected Overridable Function GetOrderLineBookedQuantity(ByVal t As Tools.Table, ByVal i As Integer) As Decimal
         Return CDec(t.GetValue(i, "SalesDocumentItem_Delivered_Quantity"))
      End Function

      Protected Overridable Function GetOrderLineQuantity(ByVal t As Tools.Table, ByVal i As Integer) As Decimal
         Return CDec(t.GetValue(i, "SalesDocumentItem_Quantity"))
      End Function

      Protected Overridable Function GetOrderLineId(ByVal t As Tools.Table, ByVal i As Integer) As Long
         Return CLng(t.GetValue(i, "SalesDocumentItem_ID"))
      End Function

      Protected Overridable Function GetOrderId(ByVal t As Tools.Table, ByVal i As Integer) As Long
         Return CLng(t.GetValue(i, "SalesDocumentItem_SalesDocument_ID"))
      End Function

      Protected Overridable Function GetOrderLineRequiresDelivery(ByVal t As Tools.Table, ByVal i As Integer) As Boolean
         Return CBool(t.GetValue(i, "SalesDocumentItem_RequiresDelivery"))
      End Function

      Protected Overridable Function GetOrderLineAvailableQuantity(ByVal t As Tools.Table, ByVal i As Integer) As Decimal
         Return CDec(t.GetValue(i, "WPI_Quantity")) '1 for serial number, multiple values for batch number, sum of quantities for a given product
      End Function

      ''' <summary>
      ''' Joins the ids into an IN list and keeps only items whose BOID equals the product-line
      ''' object id, giving one row per product line. An empty id set would leave the IN list empty,
      ''' which is why GetSelectedPackingDocumentIds returns before calling this with no selection.
      ''' </summary>
      Protected Overridable Function GetOrderLinesForOrdersQuery(ByVal selectedDocumentIds As IEnumerable(Of Long)) As String
         Return "SELECT SalesDocumentItem_ID, SalesDocumentItem_SalesDocument_ID " & " FROM terpSalesDocumentsItems " & " WHERE SalesDocumentItem_SalesDocument_ID IN (" & String.Join(", ", selectedDocumentIds) & ")" & " AND SalesDocumentItem_BOID = " & Nortavex.Business.Constants.Sales.Objects.ProductLine.Id
      End Function

#End Region

#Region "Interaction"

      ''' <summary>
      ''' Judges the selection by its totals rather than line by line, so a mixed selection is
      ''' decided by summed quantities. Get and undo need every selected line to require delivery;
      ''' updating or resetting the delivered quantity needs none to. With nothing selected both
      ''' mode flags stay True but both totals are 0, so all four items are disabled.
      ''' </summary>
      Protected Overridable Sub UpdateMenuItems()
         Dim tgDocumentDetails As Controls.TreeGrid = Host.Control(TGDocumentItemsControlName)
         Dim table As Tools.Table = tgDocumentDetails.InnerTable
         Dim selectedIds() As Long = tgDocumentDetails.GetSelectedIDs
         Dim bookedQuantity As Decimal = 0
         Dim quantity As Decimal = 0
         Dim hasShortage = False
         Dim allRequireDelivery = True
         Dim noneRequireDelivery = True
         For i = 0 To selectedIds.GetUpperBound(0)
            ' Selected ids are mapped to row positions through the grid's id column before the row
            ' readers are used.
            Dim rowIndex As Integer = table.GetRowIndex(selectedIds(i), tgDocumentDetails.IDColumn)
            Dim id = GetOrderLineId(table, rowIndex)
            bookedQuantity += GetOrderLineBookedQuantity(table, rowIndex)
            quantity += GetOrderLineQuantity(table, rowIndex)
            Dim requiresDelivery = GetOrderLineRequiresDelivery(table, rowIndex)
            allRequireDelivery = allRequireDelivery AndAlso requiresDelivery
            noneRequireDelivery = noneRequireDelivery AndAlso Not requiresDelivery
            ' Relies on Runtime_Shortage having been added during the last refresh; a single short
            ' line blocks GetFromWarehouse for the whole selection.
            If CBool(table.GetValue(rowIndex, "Runtime_Shortage")) Then
               hasShortage = True
            End If
         Next

         Menus("UndoGetFromWarehouse").Enabled = allRequireDelivery AndAlso bookedQuantity > 0
         ' Example: lines of 5 booked 5 and 4 booked 1 total 9 against 6 booked, so the get stays
         ' enabled when both require delivery and neither is short.
         Menus("GetFromWarehouse").Enabled = allRequireDelivery AndAlso quantity > bookedQuantity AndAlso Not hasShortage
         Menus("ResetDeliveredQuantity").Enabled = noneRequireDelivery AndAlso bookedQuantity > 0
         Menus("UpdateDeliveredQuantity").Enabled = noneRequireDelivery AndAlso quantity > bookedQuantity


      End Sub

      ''' <summary>
      ''' Only the two get actions turn marked exceptions into messages; an exception with any other
      ''' mark, or one raised by the undo and quantity actions, propagates to the caller.
      ''' </summary>
      Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
         MyBase.OnMenuItemClick(Key, button)
         Select Case Key
            Case "GetFromWarehouse"
               Try
                  GetFromWarehouse()
               Catch ex As PelriVexException When ex.Mark = "DeliveryNoteItemModified"
                  ' The message box receives the mark text itself.
                  MsgBox("DeliveryNoteItemModified")
               Catch ex As PelriVexException When ex.Mark = "WarehouseBookingConflict"
                  MsgBox("WarehouseBookingConflict")
               End Try
            Case "GetAllFromWarehouse"
               Try
                  GetAllFromWarehouse()
               Catch ex As PelriVexException When ex.Mark = "DeliveryNoteItemModified"
                  MsgBox("DeliveryNoteItemModified")
               Catch ex As PelriVexException When ex.Mark = "WarehouseBookingConflict"
                  MsgBox("WarehouseBookingConflict")
               End Try
            Case "UndoGetAllFromWarehouse"
               UndoGetAllFromWarehouse()
            Case "UndoGetFromWarehouse"
               UndoGetFromWarehouse()
            Case "UpdateDeliveredQuantity"
               UpdateDeliveredQuantity()
            Case "ResetDeliveredQuantity"
               ResetDeliveredQuantity()
            Case Else
               'Nothing to do
         End Select
      End Sub


      ''' <summary>
      ''' Returns order id mapped to the line ids to process. With isDocumentGridAction True, the
      ''' selected orders are expanded to all their product lines through one query, and every
      ''' selected order becomes a key even with no matching line, giving an empty list. Otherwise
      ''' only the selected rows of the items grid are used, grouped by order in table row order, so
      ''' an order appears only if at least one of its lines is selected.
      ''' </summary>
      Protected Overridable Function GetSelectedPackingDocumentIds(ByVal isDocumentGridAction As Boolean) As Dictionary(Of Long, List(Of Long))
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = New Dictionary(Of Long, List(Of Long))
         Dim orderLinesTable As Tools.Table = Nothing
         If isDocumentGridAction Then
            Dim selectedDocumentIds As Long() = DirectCast(Host.Control(TGDocumentControlName), Controls.TreeGrid).GetSelectedIDs
            If selectedDocumentIds.Length = 0 Then Return orderIds
            ' One query covers all selected orders; its rows are then matched back to each order
            ' by a full scan per order.
            orderLinesTable = GetTable(GetOrderLinesForOrdersQuery(selectedDocumentIds))
            For i As Integer = 0 To selectedDocumentIds.Length - 1
               Dim id As Long = selectedDocumentIds(i)
               Dim lineIds As List(Of Long) = New List(Of Long)
               For j As Integer = 0 To orderLinesTable.RowCount - 1
                  If GetOrderId(orderLinesTable, j) = id Then
                     lineIds.Add(GetOrderLineId(orderLinesTable, j))
                  End If
               Next
               orderIds.Add(id, lineIds)
            Next
         Else
            Dim selectedLinesIds As Long() = DirectCast(Host.Control(TGDocumentItemsControlName), Controls.TreeGrid).GetSelectedIDs
            orderLinesTable = DirectCast(Host.Control(TGDocumentItemsControlName), Controls.TreeGrid).InnerTable.Clone
            For i As Integer = 0 To orderLinesTable.RowCount - 1
               Dim id As Long = GetOrderLineId(orderLinesTable, i)
               ' Contains is the LINQ extension on the array, a linear search for each row.
               If selectedLinesIds.Contains(id) Then
                  Dim orderId As Long = GetOrderId(orderLinesTable, i)
                  If orderIds.ContainsKey(orderId) Then
                     orderIds(orderId).Add(id)
                  Else
                     Dim lineIds As List(Of Long) = New List(Of Long)
                     lineIds.Add(id)
                     orderIds.Add(orderId, lineIds)
                  End If
               End If
            Next
         End If
         Return orderIds
      End Function

      ''' <summary>
      ''' Handles each selected line separately. It opens a one-line packing document, asks for a
      ''' quantity, and records that quantity as delivered without any warehouse transaction, each
      ''' line in its own committed script. Example: ordered 10 with 3 already delivered gives a
      ''' prompt defaulting to 7, bounded by 0 and 7.
      ''' </summary>
      Protected Overridable Sub UpdateDeliveredQuantity()
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = GetSelectedPackingDocumentIds(False)
         If orderIds.Count > 0 Then
            Dim packing = GetSingleItemPacking()
            For Each orderId In orderIds.Keys
               For Each lineId In orderIds(orderId)
                  Using sc As DBScript = Portal.CreateDBScript()
                     sc.AddBeginTransaction()
                     sc.AddCommitAllTransactionsOnExecute()

                     Dim doc = GetPackingDocument(orderId, {lineId})
                     Dim docItem = doc.DocumentItems.First
                     Try
                        Dim quantity = Application.InputDecimal(Me, "Quantity", docItem.Quantity - docItem.DeliveredQuantity, 0, docItem.Quantity - docItem.DeliveredQuantity, "Prime", "msgbox2")
                        packing.PackDocumentItemWithoutWarehouseTransactionToDBScript(sc, docItem, quantity)
                     Finally
                        ' The document is closed before the script runs, since the commands are
                        ' already queued on sc. If the prompt or the packing call throws, Execute
                        ' is skipped, so nothing for that line is committed while earlier lines
                        ' stay committed.
                        doc.Close()
                     End Try
                     sc.Execute()
                  End Using
               Next
            Next
         End If
      End Sub

      ''' <summary>
      ''' Same per-line flow as UpdateDeliveredQuantity but without a prompt, clearing the delivered
      ''' quantity without touching warehouse stock.
      ''' </summary>
      Protected Overridable Sub ResetDeliveredQuantity()
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = GetSelectedPackingDocumentIds(False)
         If orderIds.Count > 0 Then
            Dim packing = GetSingleItemPacking()
            For Each orderId In orderIds.Keys
               For Each lineId In orderIds(orderId)
                  Using sc As DBScript = Portal.CreateDBScript()
                     sc.AddBeginTransaction()
                     sc.AddCommitAllTransactionsOnExecute()

                     Dim doc = GetPackingDocument(orderId, {lineId})
                     Dim docItem = doc.DocumentItems.First
                     Try
                        packing.UnpackDocumentItemWithoutWarehouseTransactionToDBScript(sc, docItem)
                     Finally
                        doc.Close()
                     End Try
                     sc.Execute()
                  End Using
               Next
            Next
         End If
      End Sub

      ''' <summary>
      ''' Packs every product line of the selected orders through the serial-number interactive
      ''' proposal. Each item commits in its own transaction. When a cancellation or
      ''' insufficient-quantity exception ends the loop, items packed before it stay booked and
      ''' later orders are not processed.
      ''' </summary>
      Protected Overridable Sub GetAllFromWarehouse()
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = GetSelectedPackingDocumentIds(True)
         If orderIds.Count > 0 Then

            Dim packing = GetMultipleItemPacking()
            Try


               For Each id As Long In orderIds.Keys
                  Dim order = GetPackingDocument(id, orderIds(id))
                  Try
                     For Each docItem In order.DocumentItems
                        Using sc As DBScript = Portal.CreateDBScript()
                           sc.AddBeginTransaction()
                           sc.AddCommitAllTransactionsOnExecute()

                           packing.PackDocumentItemToDBScript(sc, docItem)
                           sc.Execute()
                        End Using
                     Next
                  Finally
                     ' Closes each order document even when packing throws, before the outer
                     ' handlers run.
                     order.Close()
                  End Try
               Next

            Catch ex As CancelledPackingException

            Catch ex As InsufficientQuantityPackingException
               ' A cancellation is swallowed by the empty handler above. A shortage is reported as
               ' a translatable message showing the required quantity to four decimals and the
               ' product variant as medium text.
               Dim msg As Nortavex.LocalizableMessage = New Nortavex.LocalizableMessage("MissingWarehouseItem", "inventory for product or variant [{productVariant:Medium}] is insufficient to pack the required quantity of [{requiredQuantity:f4}]")
               msg.SetDecimal("requiredQuantity", ex.RequiredQuantity)
               msg.SetId("productVariant", ex.WarehouseItems.ProductVariantId)
               MsgBox(LocalizableMessageTranslator.Translate(msg))
            End Try
         End If
      End Sub

      ''' <summary>
      ''' Reverses packing for every product line of the selected orders, one transaction per item;
      ''' an exception stops the loop with earlier items already unpacked and propagates to
      ''' OnMenuItemClick.
      ''' </summary>
      Protected Overridable Sub UndoGetAllFromWarehouse()
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = GetSelectedPackingDocumentIds(True)
         If orderIds.Count > 0 Then
            Dim packing = GetMultipleItemPacking()
            For Each id As Long In orderIds.Keys
               Dim order = GetPackingDocument(id, orderIds(id))
               Try
                  For Each docItem In order.DocumentItems
                     Using sc As DBScript = Portal.CreateDBScript()
                        sc.AddBeginTransaction()
                        sc.AddCommitAllTransactionsOnExecute()

                        packing.UnpackDocumentItemToDBScript(sc, docItem)
                        sc.Execute()
                     End Using
                  Next
               Finally
                  order.Close()
               End Try
            Next
         End If
      End Sub

      ''' <summary>
      ''' Same flow as GetAllFromWarehouse, but limited to the selected lines and using the plain
      ''' interactive proposal.
      ''' </summary>
      Protected Overridable Sub GetFromWarehouse()
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = GetSelectedPackingDocumentIds(False)
         If orderIds.Count > 0 Then
            Dim packing = GetSingleItemPacking()

            Try

               For Each id As Long In orderIds.Keys
                  Dim order = GetPackingDocument(id, orderIds(id))
                  Try
                     For Each docItem In order.DocumentItems
                        Using sc As DBScript = Portal.CreateDBScript()
                           sc.AddBeginTransaction()
                           sc.AddCommitAllTransactionsOnExecute()

                           packing.PackDocumentItemToDBScript(sc, docItem)
                           sc.Execute()
                        End Using
                     Next
                  Finally
                     order.Close()
                  End Try
               Next

            Catch ex As CancelledPackingException

            Catch ex As InsufficientQuantityPackingException
               ' Builds the message by concatenation: the caption, the required quantity with up
               ' to four decimals, then the variant's medium text from the cache.
               MsgBox(GetCaptionByKey("MissingWarehouseItem") & ": " & Format(ex.RequiredQuantity, "#,##0.####") & " " & Portal.Cache.GetItemTextMedium(ex.WarehouseItems.ProductVariantId))
            End Try

         End If
      End Sub

      ''' <summary>
      ''' Unpacks only the selected lines, one transaction per item, closing each order in Finally.
      ''' </summary>
      Public Overridable Sub UndoGetFromWarehouse()
         Dim orderIds As Dictionary(Of Long, List(Of Long)) = GetSelectedPackingDocumentIds(False)
         If orderIds.Count > 0 Then
            Dim packing = GetSingleItemPacking()
            For Each id As Long In orderIds.Keys
               Dim order = GetPackingDocument(id, orderIds(id))
               Try
                  For Each docItem In order.DocumentItems
                     Using sc As DBScript = Portal.CreateDBScript()
                        sc.AddBeginTransaction()
                        sc.AddCommitAllTransactionsOnExecute()

                        packing.UnpackDocumentItemToDBScript(sc, docItem)
                        sc.Execute()
                     End Using
                  Next
               Finally
                  order.Close()
               End Try
            Next
         End If
      End Sub

      ''' <summary>
      ''' Factory for the document that opens an order limited to the given line ids; the line-level
      ''' actions pass a single id and then use only the first document item.
      ''' </summary>
      Protected Overridable Function GetPackingDocument(docId As Long, lineIds As IEnumerable(Of Long)) As PackingDocument
         Return New BusinessSuite.Sales.Documents.DeliveryNotePackingDocument(docId, lineIds)
      End Function

      ''' <summary>
      ''' Both packing factories wrap a FIFO proposal in an interactive proposal bound to this
      ''' screen; single-item packing uses the plain interactive wrapper.
      ''' </summary>
      Protected Overridable Function GetSingleItemPacking() As AutomaticPacking
         Return New AutomaticPacking(Me, New InteractivePackingProposal(New FifoPackingProposal(), Me))
      End Function

      ''' <summary>
      ''' Whole-order packing uses the serial-number interactive wrapper instead.
      ''' </summary>
      Protected Overridable Function GetMultipleItemPacking() As AutomaticPacking
         Return New AutomaticPacking(Me, New InteractiveSerialNumberPackingProposal(New FifoPackingProposal(), Me))
      End Function

#End Region

   End Class
End Namespace
