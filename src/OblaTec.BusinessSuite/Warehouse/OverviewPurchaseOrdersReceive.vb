' Drives a warehouse screen for receiving a released purchase order that the user picks in a
' search grid. The user types received and cancelled quantities into the order's item grid and
' then confirms them as one database script. Grid events keep each entry within the item's
' remaining quantity. The AcknowledgeReceipt menu wraps the grid rows in a PurchaseOrder adapter
' with PurchaseOrderLine wrappers, and ReceiveOnWarehouse.BookOrderOnStock writes the booking
' through them. The adapter re-reads the order and its product lines on construction and throws if
' they no longer agree with the grid, so the check runs before any script is built.
Imports System.Text
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BusinessSuite.SalesPurchaseBase

Namespace Warehouse
''' <summary>
''' Screen logic for the two grids "TreeGridSearchResult" (orders) and "TGPurchaseDocumentItems"
''' (lines of the selected order); the grid tables are the only state shared between the event
''' handlers and AcknowledgeReceipt.
''' </summary>
Public Class OverviewPurchaseOrdersReceive
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Runtime-only column added to the lines table on refresh; it holds the quantity the user
    ''' receives now, not the ordered quantity, and PurchaseOrderLine.Quantity reads it.
    ''' </summary>
    Protected Const GridColumnNameQuantity As String = "Runtime_Quantity"
    ''' <summary>
    ''' Runtime-only column for the quantity the user cancels now; ValidateNewValue keeps it and the
    ''' received quantity together within the remaining quantity.
    ''' </summary>
    Protected Const GridColumnNameCancelledQuantity As String = "Runtime_Cancelled_Quantity"
    Protected Const GridColumnNamePrice As String = "PurchaseDocumentItem_Prize"
    Protected Const GridColumnNameDiscountPercent As String = "PurchaseDocumentItem_DiscountPercent"
    ''' <summary>
    ''' Each name here gets an edit property in OnCreate, and SetEditProperty only allows editing of
    ''' columns that have one; price and discount are listed but pass through ValidateNewValue
    ''' unchanged.
    ''' </summary>
    Protected Shared ReadOnly EditableColumnNames As String() = {GridColumnNameQuantity, GridColumnNameCancelledQuantity, GridColumnNamePrice, GridColumnNameDiscountPercent}

    Public Sub New()

    End Sub


    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' The key "AcknowledgeReceipt" must match the Select Case in OnMenuItemClick, or the
        ' toolbar button does nothing.
        Menus.Add("AcknowledgeReceipt", "Confirm", "GenStatusCompleted", "")

        ' Properties are keyed by the grid column name, so SetEditProperty can find the editor for
        ' a cell with Properties.Item(e.ColumnName).
        For Each c In EditableColumnNames
            Properties.Add(c, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
        Next
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        Try
            ' The search grid only serves to choose the order; its actions and events are switched
            ' off, and AcknowledgeReceipt reads its selection directly.
            Dim tgSearchResult As BW2Browser.Controls.TreeGrid = Host.Control("TreeGridSearchResult")
            tgSearchResult.EnableActions = False
            tgSearchResult.IgnoreEvents = True

            Dim tgPurchaseDocumentItems = DirectCast(Host.Control("TGPurchaseDocumentItems"), BW2Browser.Controls.TreeGrid)
            ' AddCell returns the position of a new toolbar cell, and the confirm menu is then
            ' placed into exactly that cell.
            Dim index As Integer = tgPurchaseDocumentItems.ToolBar.AddCell(False)

            tgPurchaseDocumentItems.ToolBar.Add(Menus.Item("AcknowledgeReceipt"), True, index)

        Catch ex As Exception
            ' A missing control or toolbar failure is only logged, so the screen still opens, just
            ' without the confirm button.
            Portal.Trace.Log(ex, Me)
        End Try

    End Sub

    ''' <summary>
    ''' Handles only the item grid: on refresh it prepares the runtime columns, and around cell
    ''' editing it routes through SetEditProperty and GetEditPropertyValue.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)

        MyBase.OnControlEvent(sender, e)

        If sender.Name = "TGPurchaseDocumentItems" Then
            Dim tg As BW2Browser.Controls.TreeGrid = sender
            If TypeOf e Is BW2Browser.Controls.TreeGrid.RefreshingData Then
                ' The guard looks at the grid's current inner table, while the columns and values
                ' below go into the table carried by the refresh event.
                If tg.InnerTable.RowCount > 0 Then
                    Dim tbPurchaseOrderLines = DirectCast(e, BW2Browser.Controls.TreeGrid.RefreshingData).Table
                    ' Columns are added only when absent, so a repeated refresh does not fail on a
                    ' duplicate column.
                    If Not tbPurchaseOrderLines.Columns.Exists(GridColumnNameQuantity) Then
                        tbPurchaseOrderLines.Columns.Add(GridColumnNameQuantity, DataTypeEnum.tDecimal)
                    End If
                    If Not tbPurchaseOrderLines.Columns.Exists(GridColumnNameCancelledQuantity) Then
                        tbPurchaseOrderLines.Columns.Add(GridColumnNameCancelledQuantity, DataTypeEnum.tDecimal)
                    End If

                    ' Each row starts with its full remaining quantity as the received amount,
                    ' e.g. ordered 10, delivered 3, cancelled 2 gives 5; the cancelled column is
                    ' not filled here.
                    For i As Integer = 0 To tbPurchaseOrderLines.RowCount - 1
                        Dim q = GetQuantityToDeliver(tbPurchaseOrderLines, i)
                        tbPurchaseOrderLines.SetValue(i, GridColumnNameQuantity, q)
                    Next
                End If
            ElseIf TypeOf e Is BW2Browser.Controls.TreeGrid.BeforeEditCell Then
                ' Decides whether the clicked cell may be edited at all.
                SetEditProperty(tg.InnerTable, CType(e, BW2Browser.Controls.TreeGrid.BeforeEditCell))
            ElseIf TypeOf e Is BW2Browser.Controls.TreeGrid.BeforeStopEdit Then
                GetEditPropertyValue(tg.InnerTable, CType(e, BW2Browser.Controls.TreeGrid.BeforeStopEdit))
            End If
        End If

    End Sub

    Protected Sub SetEditProperty(tbPurchaseOrderLines As Table, e As BW2Browser.Controls.TreeGrid.BeforeEditCell)
        ' A cell becomes editable only if its column has an edit property and the line still has
        ' something left to deliver; for a line with 0 remaining, every column stays read-only.
        If Properties.Exists(e.ColumnName) AndAlso GetQuantityToDeliver(tbPurchaseOrderLines, e.RowIndex) > 0 Then
            e.EditProperty = Properties.Item(e.ColumnName)
        Else
            e.EditProperty = Nothing
        End If
        ' Marking the event handled makes the grid use the editor chosen here, including the
        ' Nothing that blocks editing.
        CType(e, BW2Browser.Forms.ControlEventArg).Handled = True
    End Sub

    Protected Sub GetEditPropertyValue(tbPurchaseOrderLines As Table, e As BW2Browser.Controls.TreeGrid.BeforeStopEdit)
        ' The edit properties were created as tInteger but the value is taken as Decimal, matching
        ' the decimal runtime columns.
        Dim value As Decimal = CType(e.EditProperty.Value, Decimal)
        value = ValidateNewValue(tbPurchaseOrderLines, e.RowIndex, e.EditProperty.Name, value)
        ' The edit property is cleared and the event marked handled before the value is written,
        ' so the table gets the validated value rather than the raw entry.
        e.EditProperty = Nothing
        CType(e, BW2Browser.Forms.ControlEventArg).Handled = True
        tbPurchaseOrderLines.SetValue(e.RowIndex, e.ColumnIndex, value)
    End Sub

    ''' <summary>
    ''' Remaining quantity of a line: ordered minus delivered minus cancelled, never below zero.
    ''' Example: 10 - 8 - 4 = -2 becomes 0, which also blocks editing in SetEditProperty.
    ''' </summary>
    Protected Function GetQuantityToDeliver(tbPurchaseOrderLines As Table, index As Integer) As Decimal
        Return Math.Max(CType(tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Quantity"), Decimal) - CType(tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Delivered_Quantity"), Decimal) - CType(tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Cancelled_Quantity"), Decimal), 0)
    End Function

    ''' <summary>
    ''' Clamps an edited received or cancelled quantity so that the two together never exceed the
    ''' remaining quantity; any other column is returned unchanged.
    ''' </summary>
    Protected Function ValidateNewValue(tbPurchaseOrderLines As Table, index As Integer, propertyName As String, value As Decimal) As Decimal
        Dim anotherColumnName As String = Nothing

        If propertyName = GridColumnNameQuantity Then
            anotherColumnName = GridColumnNameCancelledQuantity
        ElseIf propertyName = GridColumnNameCancelledQuantity Then
            anotherColumnName = GridColumnNameQuantity
        Else
            Return value
        End If

        ' The limit is always recomputed from the stored database quantities, not from earlier
        ' edits.
        Dim availableQuantity = GetQuantityToDeliver(tbPurchaseOrderLines, index)
        Dim anotherValue = CType(tbPurchaseOrderLines.GetValue(index, anotherColumnName), Decimal)

        ' Example: remaining 5 and cancelled entry 2; typing 4 received gives 6 > 5, so the value
        ' becomes 5 - 2 = 3.
        If value + anotherValue > availableQuantity Then
            value = availableQuantity - anotherValue
        End If

        ' If the other column alone already exceeds the limit, the subtraction turns negative and
        ' the value is floored to 0.
        If value < 0 Then value = 0

        Return value
    End Function

    Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "AcknowledgeReceipt"
                AcknowledgeReceipt()
        End Select
    End Sub

    ''' <summary>
    ''' Adapter that exposes the selected order row and its lines to ReceiveOnWarehouse. It checks
    ''' itself against the database when built, and Update recalculates the order's delivery status
    ''' inside the booking script.
    ''' </summary>
    Private Class PurchaseOrder
        Inherits ReceiveOnWarehouse.Order

        Private ReadOnly m_Portal As BW2Browser.Portal
        Private ReadOnly m_ID As Long
        Public ReadOnly Property Id As Long
            Get
                Return m_ID
            End Get
        End Property
        ''' <summary>
        ''' Business object id of the order row, used only to post the server update event.
        ''' </summary>
        Private ReadOnly m_BOID As Long
        Private ReadOnly Property Boid As Long
            Get
                Return m_BOID
            End Get
        End Property

        Private ReadOnly m_AccountContact_ID As Long
        Public Overrides ReadOnly Property AccountContactId As Long
            Get
                Return m_AccountContact_ID
            End Get
        End Property
        Private ReadOnly m_Account_ID As Long
        Public Overrides ReadOnly Property AccountId As Long
            Get
                Return m_Account_ID
            End Get
        End Property
        Private ReadOnly m_Company_ID As Long
        Public Overrides ReadOnly Property CompanyId As Long
            Get
                Return m_Company_ID
            End Get
        End Property
        Private ReadOnly m_CompanySite_ID As Long
        Public Overrides ReadOnly Property CompanySiteId As Long
            Get
                Return m_CompanySite_ID
            End Get
        End Property
        Private ReadOnly m_Currency_ID As Long
        Public Overrides ReadOnly Property CurrencyId As Long
            Get
                Return m_Currency_ID
            End Get
        End Property
        ''' <summary>
        ''' Adds to the caller's script the recount of the order's delivery status and, when the
        ''' status is complete, closes the order. The script steps depend on each other, so their
        ''' order must stay as written.
        ''' </summary>
        Public Overrides Sub Update(dbs As OblaTec.BW2Browser.Database.DBScript)
            ' Each AddSelect stores a named result set; the UPDATE below reads its count through
            ' the [{ResultSet.<name>.Cnt}] placeholder, so these selects must come first.
            dbs.AddSelect("DeliveryTotal", $"SELECT COUNT(*) AS Cnt FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_BOID IN ({PurchaseDocumentsItems.BOID.Products}) AND PurchaseDocumentItem_PurchaseDocument_ID={Id}")
            dbs.AddSelect("DeliveryPending", $"SELECT COUNT(*) AS Cnt FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_BOID IN ({PurchaseDocumentsItems.BOID.Products}) AND PurchaseDocumentItem_PurchaseDocument_ID={Id} AND (PurchaseDocumentItem_Delivered_Quantity + PurchaseDocumentItem_Cancelled_Quantity) < PurchaseDocumentItem_Quantity")
            ' "Started" counts only lines that are still pending but partly delivered, so one
            ' fully delivered line plus one untouched line gives pending 1 and started 0, which is
            ' NotDelivered rather than Partial.
            dbs.AddSelect("DeliveryStarted", $"SELECT COUNT(*) AS Cnt FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_BOID IN ({PurchaseDocumentsItems.BOID.Products}) AND PurchaseDocumentItem_PurchaseDocument_ID={Id} AND PurchaseDocumentItem_Delivered_Quantity > 0 AND (PurchaseDocumentItem_Delivered_Quantity + PurchaseDocumentItem_Cancelled_Quantity) < PurchaseDocumentItem_Quantity")
            ' The doubled braces in the interpolated string produce literal single braces for the
            ' placeholders. Example: total 3, pending 2, started 1 gives Partial; total 3, pending
            ' 0 gives Complete; total 0 gives NeedsNoDelivery.
            dbs.AddSQL($"UPDATE terpPurchaseDocuments SET PurchaseDocument_Delivery_Status_Dimension_ID=CASE WHEN [{{ResultSet.DeliveryPending.Cnt}}]>0 AND [{{ResultSet.DeliveryStarted.Cnt}}]>0 THEN {DeliveryStatus.ID.Partial} WHEN [{{ResultSet.DeliveryPending.Cnt}}]>0 THEN {DeliveryStatus.ID.NotDelivered} WHEN [{{ResultSet.DeliveryTotal.Cnt}}]>0 THEN {DeliveryStatus.ID.Complete} ELSE {DeliveryStatus.ID.NeedsNoDelivery} END WHERE PurchaseDocument_ID={Id}")
            ' The WHERE clause relies on the status written by the previous statement, so a
            ' complete order is set to closed in both edit and document status in the same script.
            dbs.AddSQL($"UPDATE terpPurchaseDocuments SET PurchaseDocument_Edit_Status_Dimension_ID={DocumentEditStatus.ID.Closed}, PurchaseDocument_Status_Dimension_ID={Purchase.Documents.DocumentBase.DocumentStatus.ID.Closed} WHERE PurchaseDocument_ID={Id} AND PurchaseDocument_Delivery_Status_Dimension_ID={DeliveryStatus.ID.Complete}")
            dbs.Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, Id, Boid, dbs.Portal.User.ID, Long.MaxValue, "", "")
        End Sub

        Private ReadOnly m_Warehouse_ID As Long
        Public Overrides ReadOnly Property WarehouseId As Long
            Get
                Return m_Warehouse_ID
            End Get
        End Property


        ''' <summary>
        ''' Copies the header ids from the given order row and wraps every row of the lines table.
        ''' It then validates the header and the lines against the database, throwing
        ''' ArgumentException on any mismatch.
        ''' </summary>
        Public Sub New(ownerPortal As BW2Browser.Portal, orders As Table, index As Integer, lines As Table)
            ' The index is only checked against the upper bound; both tables must be present and
            ' the lines table must have at least one row.
            If orders Is Nothing OrElse orders.RowCount <= index OrElse lines Is Nothing OrElse lines.RowCount = 0 Then
                Throw New ArgumentException("Purchase order adapter requires non empty orders and lines tables to be initialized")
            End If
            m_Portal = ownerPortal
            m_ID = orders.GetValue(index, "PurchaseDocument_ID")
            m_BOID = orders.GetValue(index, "PurchaseDocument_BOID")
            m_AccountContact_ID = orders.GetValue(index, "PurchaseDocument_AccountContact_ID")
            m_Account_ID = orders.GetValue(index, "PurchaseDocument_Account_ID")
            m_Company_ID = orders.GetValue(index, "PurchaseDocument_Company_ID")
            m_CompanySite_ID = orders.GetValue(index, "PurchaseDocument_CompanySite_ID")
            m_Currency_ID = orders.GetValue(index, "PurchaseDocument_Currency_ID")
            m_Warehouse_ID = orders.GetValue(index, "PurchaseDocument_Warehouse_ID")

            _lines = New List(Of ReceiveOnWarehouse.Line)
            ' The wrappers are built over the result of lines.Clone rather than over the grid
            ' table itself.
            Dim clonedLines = lines.Clone
            For i As Integer = 0 To clonedLines.RowCount - 1
                _lines.Add(New PurchaseOrderLine(clonedLines, i))
            Next

            ' Header first, then lines: AssertLines trusts m_ID, which AssertOrder has just
            ' confirmed is a released order the query can see.
            AssertOrder()
            AssertLines()
        End Sub

        Private Sub AssertLines()
            ' Reads only the order's product lines from the database, so the grid must hold
            ' exactly those lines for the count comparison to pass.
            Dim lines = m_Portal.GetTableNoCacheUpdate($"SELECT PurchaseDocumentItem_ID, PurchaseDocumentItem_Quantity, PurchaseDocumentItem_Delivered_Quantity FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID = {m_ID} AND PurchaseDocumentItem_BOID = {Nortavex.Business.Constants.Purchase.Objects.ProductLine.Id}")
            If lines.RowCount <> _lines.Count Then
                Throw New ArgumentException($"Purchase order adapter received a wrong number of lines. Expected {lines.RowCount}, actual {_lines.Count}")
            End If
            For i As Integer = 0 To lines.RowCount - 1
                Dim orderLineId As Long = CLng(lines.GetValue(i, "PurchaseDocumentItem_ID"))
                Dim quantity As Decimal = CDec(lines.GetValue(i, "PurchaseDocumentItem_Quantity"))
                Dim delivered_quantity As Decimal = CDec(lines.GetValue(i, "PurchaseDocumentItem_Delivered_Quantity"))
                ' Every database line must have a grid line with the same id. Example: DB quantity
                ' 10 and delivered 6 leave 4, so received 3 plus cancelled 2 (5) throws.
                Dim match As PurchaseOrderLine = _lines.FirstOrDefault(Function(x) x.Id = orderLineId)
                If match Is Nothing Then
                    Throw New ArgumentException($"Purchase order adapter cannot be initialized. There is no match for line id {orderLineId} with quantity {quantity}")
                ElseIf (match.Quantity + match.CancelledQuantity) > quantity - delivered_quantity Then
                    Throw New ArgumentException($"Purchase order adapter cannot be initialized. Line id {orderLineId} with quantity {quantity} and delivered quantity {delivered_quantity} cannot be updated with received quantity {match.Quantity} and cancelled quantity {match.CancelledQuantity}")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Confirms the order still exists in released edit status, is returned by the search
        ''' template, and has unchanged account, contact, company, site, currency and warehouse ids.
        ''' </summary>
        Private Sub AssertOrder()
            Dim orderProperties As IEnumerable(Of (String, Long)) = New (String, Long)() {
                    ("PurchaseDocument_AccountContact_ID", m_AccountContact_ID),
                    ("PurchaseDocument_Account_ID", m_Account_ID),
                    ("PurchaseDocument_Company_ID", m_Company_ID),
                    ("PurchaseDocument_CompanySite_ID", m_CompanySite_ID),
                    ("PurchaseDocument_Currency_ID", m_Currency_ID),
                    ("PurchaseDocument_Warehouse_ID", m_Warehouse_ID)
                }
            ' ReplaceSQL expands the [{SQLTemplate.PurchaseDocuments.WhereSearchPurchase}]
            ' placeholder into SQL before the query runs; the doubled braces yield its literal
            ' braces.
            Dim sql As String = m_Portal.Application.StartItem.ReplaceSQL($"SELECT TOP 1 {String.Join(", ", orderProperties.Select(Function(x) x.Item1))} FROM terpPurchaseDocuments
WHERE PurchaseDocument_ID = {m_ID}
AND ([{{SQLTemplate.PurchaseDocuments.WhereSearchPurchase}}])
AND PurchaseDocument_Edit_Status_Dimension_ID = {Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id}", False, Nothing, False)

            Dim actual As Table = m_Portal.GetTableNoCacheUpdate(sql)
            ' No row means the order is not released or the template filters it out; the message
            ' cannot tell these apart.
            If actual.RowCount <> 1 Then
                Throw New ArgumentException("Purchase order adapter cannot be initialized. Purchase order is in the wrong state or user doesn't have a permission")
            End If
            ' Each stored id is compared with the fresh value, and the error names the first
            ' differing field by its caption.
            For Each property_value In orderProperties
                If actual.GetValueAsInt64(0, property_value.Item1) <> property_value.Item2 Then
                    Throw New ArgumentException($"Purchase order adapter cannot be initialized. Property was modified: {m_Portal.Application.StartItem.GetCaptionByKey(property_value.Item1)}")
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Live view of one row of the lines table: every property reads its column on each call, so it
    ''' reflects later changes to that row.
    ''' </summary>
    Private Class PurchaseOrderLine
        Inherits ReceiveOnWarehouse.Line

        ''' <summary>
        ''' The table is shared by all line wrappers of one order; index selects the row.
        ''' </summary>
        Private ReadOnly tbPurchaseOrderLines As Table
        Private ReadOnly index As Integer

        Public Sub New(lines As Table, index As Integer)
            tbPurchaseOrderLines = lines
            Me.index = index
        End Sub
        Public Overrides ReadOnly Property PriorityId As Long
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Priority_Dimension_ID")
            End Get
        End Property
        Public Overrides ReadOnly Property FlagId As Long
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Flag_Dimension_ID")
            End Get
        End Property
        Public Overrides ReadOnly Property ArrivalItemRefOrderLineColumnName As String
            Get
                Return "PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID"
            End Get
        End Property
        Public Overrides ReadOnly Property Id As Long
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_ID")
            End Get
        End Property
        Private ReadOnly Property Boid As Long
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_BOID")
            End Get
        End Property
        Public Overrides ReadOnly Property NodeOrder As Decimal
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_NodeOrder")
            End Get
        End Property
        Public Overrides ReadOnly Property Price As Decimal
            Get
                Return tbPurchaseOrderLines.GetValue(index, GridColumnNamePrice)
            End Get
        End Property
        Public Overrides ReadOnly Property DiscountPercent As Decimal
            Get
                Return tbPurchaseOrderLines.GetValue(index, GridColumnNameDiscountPercent)
            End Get
        End Property
        Public Overrides ReadOnly Property ProductHasSerialNumbers As Boolean
            Get
                Return tbPurchaseOrderLines.GetValue(index, "ProductVariant_RequireSerialNumbers")
            End Get
        End Property
        Public Overrides ReadOnly Property ProductId As Long
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Product_ID")
            End Get
        End Property
        ''' <summary>
        ''' A product needs control on receiving if any of its incoming control, warehouse place,
        ''' charge number or serial number flags is set.
        ''' </summary>
        Public Overrides ReadOnly Property ProductRequiresControlByReceiving As Boolean
            Get
                Return CBool(tbPurchaseOrderLines.GetValue(index, "ProductVariant_RequiresIncomingControl")) OrElse CBool(tbPurchaseOrderLines.GetValue(index, "ProductVariant_WarehousePlaceManaged")) OrElse CBool(tbPurchaseOrderLines.GetValue(index, "ProductVariant_RequireChargeNumbers")) OrElse CBool(tbPurchaseOrderLines.GetValue(index, "ProductVariant_RequireSerialNumbers"))
            End Get
        End Property
        Public Overrides ReadOnly Property ProductVariantId As Long
            Get
                Return tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_ProductVariant_ID")
            End Get
        End Property
        ''' <summary>
        ''' Returns the amount being received now from the runtime column, not the ordered quantity.
        ''' </summary>
        Public Overrides ReadOnly Property Quantity As Decimal
            Get
                Return tbPurchaseOrderLines.GetValue(index, GridColumnNameQuantity)
            End Get
        End Property
        Public Overrides ReadOnly Property CancelledQuantity As Decimal
            Get
                Return tbPurchaseOrderLines.GetValue(index, GridColumnNameCancelledQuantity)
            End Get
        End Property
        ''' <summary>
        ''' A line counts as a drop shipment when it does not require delivery.
        ''' </summary>
        Public Overrides ReadOnly Property DropShipment As Boolean
            Get
                Return Not CBool(tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_RequiresDelivery"))
            End Get
        End Property
        Public Overrides ReadOnly Property WarehouseItemRefOrderLineColumnName As String
            Get
                Return "WarehousePlaceItem_Order_PurchaseDocumentItem_ID"
            End Get
        End Property
        ''' <summary>
        ''' Locks the line and adds a concurrency check. The select returns the line only if its
        ''' delivered and cancelled quantities still equal those loaded into the grid.
        ''' </summary>
        Public Overrides Sub Lock(dbs As BW2Browser.Database.DBScript)
            dbs.AddLockItem(Id, Boid)
            Dim pdi As New StringBuilder
            pdi.Append($"SELECT PurchaseDocumentItem_PurchaseDocument_ID AS PD_ID, PurchaseDocument_BOID FROM terpPurchaseDocumentsItems")
            pdi.Append($"  INNER JOIN terpPurchaseDocuments ON PurchaseDocument_ID = PurchaseDocumentItem_PurchaseDocument_ID")
            pdi.Append($" WHERE PurchaseDocumentItem_ID = {Id} AND PurchaseDocumentItem_Delivered_Quantity = {CDBStr(CType(tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Delivered_Quantity"), Decimal))}")
            pdi.Append($" AND PurchaseDocumentItem_Cancelled_Quantity = {CDBStr(CType(tbPurchaseOrderLines.GetValue(index, "PurchaseDocumentItem_Cancelled_Quantity"), Decimal))}")
            dbs.AddSelect("PDI", pdi.ToString)
            ' The NonEmpty check sits between a mark named ItemHasBeenModified and a reset to an
            ' empty mark, so only this check carries that label.
            dbs.AddMark("ItemHasBeenModified")
            dbs.AddCheck(CheckType.NonEmpty, "[{ResultSet.PDI}]")
            dbs.AddMark("")
        End Sub

        ''' <summary>
        ''' Adds q to the stored value instead of overwriting it, so adding this step twice to a
        ''' script books the quantity twice.
        ''' </summary>
        Public Overrides Sub UpdateDeliveredQuantity(dbs As BW2Browser.Database.DBScript, q As Decimal)
            dbs.AddSQL($"UPDATE terpPurchaseDocumentsItems SET PurchaseDocumentItem_Delivered_Quantity = PurchaseDocumentItem_Delivered_Quantity + {CDBStr(q)} WHERE PurchaseDocumentItem_ID = {Id}")
        End Sub
        Public Overrides Sub UpdateCancelledQuantity(dbs As BW2Browser.Database.DBScript, q As Decimal)
            dbs.AddSQL($"UPDATE terpPurchaseDocumentsItems SET PurchaseDocumentItem_Cancelled_Quantity = PurchaseDocumentItem_Cancelled_Quantity + {CDBStr(q)} WHERE PurchaseDocumentItem_ID = {Id}")
        End Sub
        ''' <summary>
        ''' Releases the lock taken in Lock and posts an update event for the line, in the same
        ''' script.
        ''' </summary>
        Public Overrides Sub UnlockAndPostEvent(dbs As BW2Browser.Database.DBScript)
            dbs.AddUnlockItem(Id, Boid)
            dbs.Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, Id, Boid, dbs.Portal.User.ID, Long.MaxValue, "", "")
        End Sub
    End Class


    ''' <summary>
    ''' Books the entered quantities of the selected order in a single DB script. Invalid data from
    ''' the adapter, or a missing entry, ends with a message box and nothing written.
    ''' </summary>
    Public Overridable Sub AcknowledgeReceipt()
        Application.Hourglass()

        Try
            Dim tbPurchaseOrderLines = DirectCast(Host.Control("TGPurchaseDocumentItems"), BW2Browser.Controls.TreeGrid).InnerTable
            Dim tgSearchResult As BW2Browser.Controls.TreeGrid = Host.Control("TreeGridSearchResult")
            Dim tbPurchaseOrders = tgSearchResult.InnerTable
            ' The selected order row is found by the selected id in the grid's id column, which
            ' gives the row index for the adapter.
            Dim selectedId As Long = tgSearchResult.SelectedItemID
            Dim index As Integer = tbPurchaseOrders.GetRowIndex(selectedId, tgSearchResult.IDColumn)

            ' Construction runs AssertOrder and AssertLines, so a stale grid throws here and is
            ' shown through the general Catch.
            Dim order As New PurchaseOrder(Portal, tbPurchaseOrders, index, tbPurchaseOrderLines)

            ' Two flags record whether anything is received and whether anything is cancelled;
            ' either one is enough to go on.
            Dim bookOnStock As Boolean = False
            Dim bookCancelled As Boolean = False
            For Each l In order.Lines
                If l.Quantity <> 0 Then bookOnStock = True
                If l.CancelledQuantity <> 0 Then bookCancelled = True
            Next
            If Not bookOnStock AndAlso Not bookCancelled Then
                MsgBox("NoQuantityEntered", "Prime", BW2Browser.Forms.MessageBoxStyle.Exclamation, BW2Browser.Forms.MessageBoxButtonStyle.OkOnly, Nothing, "")
                ' Exit Sub inside Try still runs the Finally block, so the hourglass is always
                ' cleared.
                Exit Sub
            End If

            Using dbs = Portal.CreateDBScript
                dbs.AddBeginTransaction()
                ' Both calls are added before any booking steps, so everything BookOrderOnStock
                ' adds runs inside that transaction.
                dbs.AddCommitAllTransactionsOnExecute()
                If bookOnStock Then
                    ' Stock bookings first ask for document details in a dialog, preset with the
                    ' order's account.
                    Dim dialog As BusinessItem = CreateItem("1b22170b-8e8f-43e6-b786-7c4a5c5042e0", False)
                    dialog.Properties("Runtime_Account_ID").Value = order.AccountId
                    ' If the dialog is not confirmed, no booking is added and the script executes
                    ' with only its transaction commands.
                    If dialog.ShowDialog = BusinessItem.BW2DialogResult.OK Then
                        ReceiveOnWarehouse.BookOrderOnStock(dbs, order, dialog.Properties("Runtime_Number").Value, CDate(dialog.Properties("Runtime_Date").Value), CStr(dialog.Properties("Runtime_Remarks").Value))
                    End If
                Else
                    ' With only cancellations, booking runs without number, date or remarks.
                    ReceiveOnWarehouse.BookOrderOnStock(dbs, order, Nothing, Nothing, Nothing)
                End If
                dbs.Execute()
            End Using

        Catch dex As BW2DataException
            ' The data exception handler comes before the general one; in the other order, the
            ' general Catch would take every data error.
            OnDataException(dex, False)
        Catch ex As Exception
            MsgBox(ex.Message, "Prime", BW2Browser.Forms.MessageBoxStyle.Critical, BW2Browser.Forms.MessageBoxButtonStyle.OkOnly, Nothing, "")
        Finally
            Application.EndHourglass()
        End Try

    End Sub

End Class
End Namespace
