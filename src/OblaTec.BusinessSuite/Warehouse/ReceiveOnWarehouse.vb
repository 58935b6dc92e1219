' Books an order's received quantities into stock and records them as a closed receiving document,
' with every write queued on one DBScript. Callers subclass Order and Line to supply header
' values, line values and the persistence hooks. BookOrderOnStock first walks the lines, creating
' warehouse items and collecting their GUIDs on each Line, and then updates the order. It then
' builds the receiving header and one receiving item per received line. Finally it links the
' collected warehouse items to their receiving item by GUID and marks the receiving document
' closed.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business.Constants

Namespace Warehouse

  Public NotInheritable Class ReceiveOnWarehouse

    ''' <summary>
    ''' Private so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Overload with no hook for extra warehouse-item properties.
    ''' </summary>
    Public Shared Sub BookOrderOnStock(dbs As DBScript,
                                       order As Order,
                                       arrivalNumber As Object,
                                       arrivalDate As Date,
                                       arrivalRemarks As String)
      BookOrderOnStock(dbs, order, arrivalNumber, arrivalDate, arrivalRemarks, Nothing)
    End Sub

    ''' <summary>
    ''' setWarehouseItemPropertiesExtension may be Nothing. When given, it is called once per
    ''' created warehouse item, after the standard properties are set and before the item is saved,
    ''' so it can add to or override any of them. Nothing is committed here; every write goes into
    ''' dbs.
    ''' </summary>
    Public Shared Sub BookOrderOnStock(dbs As DBScript,
                                       order As Order,
                                       arrivalNumber As Object,
                                       arrivalDate As Date,
                                       arrivalRemarks As String,
                                       setWarehouseItemPropertiesExtension As Action(Of BusinessItem))
      ' Set only by lines with a nonzero Quantity. A line that carries only a cancelled quantity
      ' is still locked and updated, but never causes a receiving document to be created.
      Dim hasArrival As Boolean = False
      For Each orderLine As Line In order.Lines
        ' Lines with neither a quantity nor a cancellation are skipped entirely: they are not
        ' locked and no hooks are called for them.
        If orderLine.Quantity <> 0 OrElse orderLine.CancelledQuantity <> 0 Then
          ' Each processed line is locked before its quantities are written and released by
          ' UnlockAndPostEvent at the end of this block. Both calls do nothing unless the subclass
          ' overrides them.
          orderLine.Lock(dbs)
          If orderLine.Quantity <> 0 Then
            hasArrival = True
            Dim itemQuantity As Decimal = orderLine.Quantity
            ' Captures the full line quantity before the serial-number split below changes
            ' itemQuantity, so the delivered quantity is the whole line quantity.
            Dim deliveredQuantity As Decimal = itemQuantity
            Dim itemCount As Integer = 1
            ' Serial-numbered products get one warehouse item per unit, each with quantity 1. A
            ' line quantity of 3 gives itemCount 3 and three items of 1, while a non-serial line
            ' of 2.5 gives a single item of 2.5.
            If orderLine.ProductHasSerialNumbers Then
              itemCount = CInt(itemQuantity)
              itemQuantity = 1
            End If
            For index As Integer = 1 To itemCount
              ' Drop-shipment lines create no warehouse items, so their WarehouseItemGuids stays
              ' Nothing. Their delivered quantity is still updated after the loop.
              If Not orderLine.DropShipment Then
                Dim warehouseItem As BusinessItem = dbs.Portal.CreateItem(Nortavex.Business.Constants.Warehouse.Objects.WarehouseItem.Guid, True)
                warehouseItem.Properties("WarehousePlaceItem_Company_ID").ManagedValue = order.CompanyId
                warehouseItem.Properties("WarehousePlaceItem_CompanySite_ID").ManagedValue = order.CompanySiteId
                warehouseItem.Properties("WarehousePlaceItem_Warehouse_ID").ManagedValue = order.WarehouseId
                warehouseItem.Properties("WarehousePlaceItem_Priority_Dimension_ID").ManagedValue = orderLine.PriorityId
                warehouseItem.Properties("WarehousePlaceItem_Flag_Dimension_ID").ManagedValue = orderLine.FlagId
                warehouseItem.Properties("WarehousePlaceItem_Product_ID").ManagedValue = orderLine.ProductId
                warehouseItem.Properties("WarehousePlaceItem_ProductVariant_ID").ManagedValue = orderLine.ProductVariantId
                ' Serial number, batch number and the back-reference column are written only when
                ' non-empty; otherwise the property is left untouched.
                If Not String.IsNullOrEmpty(orderLine.SerialNumber) Then
                  warehouseItem.Properties("WarehousePlaceItem_SerialNumber").ManagedValue = orderLine.SerialNumber
                End If
                If Not String.IsNullOrEmpty(orderLine.BatchNumber) Then
                  warehouseItem.Properties("WarehousePlaceItem_BatchNumber").ManagedValue = orderLine.BatchNumber
                End If
                ' The subclass names the column that points back at the order line. An empty name
                ' means no back-reference is stored.
                If Not String.IsNullOrEmpty(orderLine.WarehouseItemRefOrderLineColumnName) Then
                  warehouseItem.Properties(orderLine.WarehouseItemRefOrderLineColumnName).ManagedValue = orderLine.Id
                End If
                warehouseItem.Properties("WarehousePlaceItem_DateIn").ManagedValue = arrivalDate
                warehouseItem.Properties("WarehousePlaceItem_Quantity").ManagedValue = itemQuantity
                ' Products that require control on receiving enter stock with the control status
                ' instead of available.
                If orderLine.ProductRequiresControlByReceiving Then
                  warehouseItem.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusControl.Id
                Else
                  warehouseItem.Properties("WarehousePlaceItem_Status_Dimension_ID").ManagedValue = Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Id
                End If
                ' A place ID of 0 means none was given, so the property is left unset.
                If orderLine.WarehousePlaceId <> 0 Then
                  warehouseItem.Properties("WarehousePlaceItem_WarehousePlace_ID").ManagedValue = orderLine.WarehousePlaceId
                End If
                If setWarehouseItemPropertiesExtension IsNot Nothing Then
                  setWarehouseItemPropertiesExtension.Invoke(warehouseItem)
                End If
                ' Collected before saving. In the second pass these GUIDs feed the IN clause that
                ' links the items to their receiving item.
                orderLine.AddWarehouseItemGuid(warehouseItem.GUID)
                warehouseItem.SaveAndCloseToDBScript(dbs, False)
              End If
            Next
            ' Receives deliveredQuantity, the full line quantity, once per line, whether one item,
            ' several items or none were created.
            orderLine.UpdateDeliveredQuantity(dbs, deliveredQuantity)
          End If
          If orderLine.CancelledQuantity <> 0 Then
            orderLine.UpdateCancelledQuantity(dbs, orderLine.CancelledQuantity)
          End If
          orderLine.UnlockAndPostEvent(dbs)
        End If
      Next
      ' Called after every line has been processed and before the receiving document is built.
      order.Update(dbs)

      If hasArrival Then
        ' The header copies the order's company, site, account, contact, currency and warehouse.
        ' It starts in editing and in-process state under the current user, and takes the caller's
        ' number, date and remarks.
        Dim arrival As BusinessItem = dbs.Portal.CreateItem(Nortavex.Business.Constants.Purchase.Objects.Receiving.Guid, True)
        arrival.Properties("PurchaseDocument_Currency_ID").ManagedValue = order.CurrencyId
        arrival.Properties("PurchaseDocument_Company_ID").ManagedValue = order.CompanyId
        arrival.Properties("PurchaseDocument_CompanySite_ID").ManagedValue = order.CompanySiteId
        arrival.Properties("PurchaseDocument_Account_ID").ManagedValue = order.AccountId
        arrival.Properties("PurchaseDocument_AccountContact_ID").ManagedValue = order.AccountContactId
        arrival.Properties("PurchaseDocument_Warehouse_ID").ManagedValue = order.WarehouseId
        arrival.Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Editing
        arrival.Properties("PurchaseDocument_Status_Dimension_ID").ManagedValue = OblaTec.BusinessSuite.Purchase.Documents.DocumentBase.DocumentStatus.ID.InProcess
        arrival.Properties("PurchaseDocument_Personnel_ID").ManagedValue = dbs.Portal.User.ID
        arrival.Properties("PurchaseDocument_Number").ManagedValue = arrivalNumber
        arrival.Properties("PurchaseDocument_Date").ManagedValue = arrivalDate
        arrival.Properties("PurchaseDocument_Remarks").ManagedValue = arrivalRemarks
        arrival.ReadOnly = False
        ' Saved but not closed, because the loop below creates its document items from it. Closing
        ' happens only after all items are queued.
        arrival.SaveToDBScript(dbs, False)

        ' Second pass over the same lines, taking only nonzero quantities, so it covers exactly
        ' the lines that set hasArrival.
        For Each arrivalLine As Line In order.Lines
          If arrivalLine.Quantity <> 0 Then
            Dim arrivalItem As BusinessItem = DirectCast(arrival, OblaTec.BusinessSuite.Purchase.Documents.DocumentBase).CreateDocumentItem()
            arrivalItem.Properties("PurchaseDocumentItem_Product_ID").ManagedValue = arrivalLine.ProductId
            arrivalItem.Properties("PurchaseDocumentItem_ProductVariant_ID").ManagedValue = arrivalLine.ProductVariantId
            arrivalItem.Properties("PurchaseDocumentItem_Quantity").ManagedValue = arrivalLine.Quantity
            ' These helpers skip 0 and null or empty values, so an unset optional line value
            ' leaves the receiving item's property as created instead of writing a zero or a
            ' blank.
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_Description", arrivalLine.Description)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_Name", arrivalLine.Name)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_Name2", arrivalLine.Name2)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_Priority_Dimension_ID", arrivalLine.PriorityId)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_Flag_Dimension_ID", arrivalLine.FlagId)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_Taxcode_ID", arrivalLine.TaxcodeId)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_FinancialAccount_ID", arrivalLine.FinancialAccountId)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_BusinessUnit_Dimension_ID", arrivalLine.BusinessUnitId)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_CostUnit_ID", arrivalLine.CostUnitId)
            AssignManagedValueIfNotDefault(arrivalItem, "PurchaseDocumentItem_ProfitCenter_Dimension_ID", arrivalLine.ProdictCenterId)
            arrivalItem.Properties("PurchaseDocumentItem_ExplicitPrizing").Value = True
            arrivalItem.Properties("PurchaseDocumentItem_Prize").ManagedValue = arrivalLine.Price
            arrivalItem.Properties("PurchaseDocumentItem_DiscountPercent").ManagedValue = arrivalLine.DiscountPercent
            arrivalItem.Properties("PurchaseDocumentItem_NodeOrder").ManagedValue = arrivalLine.NodeOrder
            If Not String.IsNullOrEmpty(arrivalLine.ArrivalItemRefOrderLineColumnName) Then
              arrivalItem.Properties(arrivalLine.ArrivalItemRefOrderLineColumnName).ManagedValue = arrivalLine.Id
            End If
            ' Links the item to its header through a ResolveID built from the header's UniqueId,
            ' not a numeric ID.
            arrivalItem.Properties("PurchaseDocumentItem_PurchaseDocument_ID").ManagedValue = New ResolveID(arrival.UniqueId)
            arrivalItem.SaveAndCloseToDBScript(dbs, False)
            ' Runs only for lines that collected warehouse item GUIDs in the first pass. The
            ' statement sets the arrival item reference on those stock rows by joining tbw2Items
            ' on the item ID and matching Item_Guid against the quoted list, e.g. 'g1','g2'.
            If Not arrivalLine.DropShipment AndAlso arrivalLine.WarehouseItemGuids IsNot Nothing Then
              Dim sqlText As String = ""
              sqlText &= "UPDATE terpWarehousesPlacesItems SET WarehousePlaceItem_Arrival_PurchaseDocumentItem_ID=" & ResolveID.GetResolverString(dbs, arrivalItem.GUID)
              sqlText &= " FROM terpWarehousesPlacesItems INNER JOIN tbw2Items ON WarehousePlaceItem_ID=Item_ID"
              sqlText &= " WHERE Item_Guid IN (" & arrivalLine.WarehouseItemGuids & ")"
              dbs.AddSQL(sqlText)
            End If
          End If
        Next

        ' Closed once all items and link updates are queued. The statement queued after it then
        ' sets both the edit status and the document status to closed, replacing the editing and
        ' in-process values the header was saved with.
        arrival.CloseToDBScript(dbs)
        dbs.AddSQL("UPDATE terpPurchaseDocuments SET PurchaseDocument_Edit_Status_Dimension_ID=" & OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Closed &
                   ", PurchaseDocument_Status_Dimension_ID=" & OblaTec.BusinessSuite.Purchase.Documents.DocumentBase.DocumentStatus.ID.Closed &
                   " WHERE PurchaseDocument_ID=" & ResolveID.GetResolverString(dbs, arrival.GUID))
      End If
    End Sub

    ''' <summary>
    ''' Writes a Long only when it is nonzero; 0 is treated as not set.
    ''' </summary>
    Protected Shared Sub AssignManagedValueIfNotDefault(bi As BusinessItem, propertyName As String, value As Long)
      If value <> 0 Then
        bi.Properties(propertyName).ManagedValue = value
      End If
    End Sub

    ''' <summary>
    ''' Nothing and the empty string are both treated as not set.
    ''' </summary>
    Protected Shared Sub AssignManagedValueIfNotDefault(bi As BusinessItem, propertyName As String, value As String)
      If Not String.IsNullOrEmpty(value) Then
        bi.Properties(propertyName).ManagedValue = value
      End If
    End Sub

    ''' <summary>
    ''' Order header supplied by the caller. BookOrderOnStock enumerates Lines twice and reads back
    ''' in the second pass the GUIDs gathered on each Line in the first. Both enumerations therefore
    ''' need to return the same Line instances. The base property returns the protected _lines list,
    ''' which subclasses fill.
    ''' </summary>
    Public MustInherit Class Order

      Protected _lines As List(Of Line)

      Public MustOverride ReadOnly Property CompanyId As Long
      Public MustOverride ReadOnly Property CompanySiteId As Long
      Public MustOverride ReadOnly Property WarehouseId As Long
      Public MustOverride ReadOnly Property AccountId As Long
      Public MustOverride ReadOnly Property AccountContactId As Long
      Public MustOverride ReadOnly Property CurrencyId As Long

      ''' <summary>
      ''' Called once, after all lines are processed and before the receiving document is created.
      ''' </summary>
      Public MustOverride Sub Update(dbs As DBScript)

      Protected Sub New()
      End Sub

      Public Overridable ReadOnly Property Lines As IEnumerable(Of Line)
        Get
          Return _lines
        End Get
      End Property

      Public Overridable ReadOnly Property Id As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property Boid As Long
        Get
          Return 0
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Order line supplied by the caller. Abstract members supply what every line needs. The
    ''' overridable values default to 0, Nothing or False, which BookOrderOnStock reads as not set,
    ''' and the hooks default to doing nothing.
    ''' </summary>
    Public MustInherit Class Line

      ''' <summary>
      ''' Holds the quoted, comma-separated GUIDs of warehouse items created for this line; stays
      ''' Nothing until the first GUID is added.
      ''' </summary>
      Private _warehouseItemGuid As String = Nothing

      Public MustOverride ReadOnly Property Id As Long
      Public MustOverride ReadOnly Property Quantity As Decimal
      Public MustOverride ReadOnly Property CancelledQuantity As Decimal
      Public MustOverride ReadOnly Property ProductId As Long
      Public MustOverride ReadOnly Property ProductVariantId As Long
      Public MustOverride ReadOnly Property Price As Decimal
      Public MustOverride ReadOnly Property NodeOrder As Decimal
      Public MustOverride ReadOnly Property ProductHasSerialNumbers As Boolean
      Public MustOverride ReadOnly Property ProductRequiresControlByReceiving As Boolean
      ''' <summary>
      ''' Columns on the warehouse item and on the receiving item that receive this line's Id; a
      ''' null or empty name disables the back-reference.
      ''' </summary>
      Public MustOverride ReadOnly Property WarehouseItemRefOrderLineColumnName As String
      Public MustOverride ReadOnly Property ArrivalItemRefOrderLineColumnName As String

      Protected Sub New()
      End Sub

      Public Overridable ReadOnly Property PriorityId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property FlagId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property SerialNumber As String
        Get
          Return Nothing
        End Get
      End Property

      Public Overridable ReadOnly Property BatchNumber As String
        Get
          Return Nothing
        End Get
      End Property

      Public Overridable ReadOnly Property WarehousePlaceId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property DiscountPercent As Decimal
        Get
          Return 0D
        End Get
      End Property

      Public Overridable ReadOnly Property Name As String
        Get
          Return Nothing
        End Get
      End Property

      Public Overridable ReadOnly Property Name2 As String
        Get
          Return Nothing
        End Get
      End Property

      Public Overridable ReadOnly Property Description As String
        Get
          Return Nothing
        End Get
      End Property

      Public Overridable ReadOnly Property FinancialAccountId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property TaxcodeId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property BusinessUnitId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property ProdictCenterId As Long
        Get
          Return 0
        End Get
      End Property

      Public Overridable ReadOnly Property CostUnitId As Long
        Get
          Return 0
        End Get
      End Property

      ''' <summary>
      ''' Called first for each processed line. The hooks then run in this order: Lock,
      ''' UpdateDeliveredQuantity, UpdateCancelledQuantity, UnlockAndPostEvent. Each does nothing
      ''' unless overridden.
      ''' </summary>
      Public Overridable Sub Lock(dbs As DBScript)
      End Sub

      Public Overridable Sub UpdateDeliveredQuantity(dbs As DBScript, q As Decimal)
      End Sub

      Public Overridable Sub UpdateCancelledQuantity(dbs As DBScript, q As Decimal)
      End Sub

      Public Overridable Sub UnlockAndPostEvent(dbs As DBScript)
      End Sub

      ''' <summary>
      ''' Builds the list in SQL IN-clause form: a first call with g1 gives 'g1', and a second with
      ''' g2 gives 'g1','g2'. The value is inserted as given between single quotes.
      ''' </summary>
      Public Sub AddWarehouseItemGuid(v As String)
        If _warehouseItemGuid IsNot Nothing Then
          _warehouseItemGuid &= ",'" & v & "'"
          Return
        End If
        _warehouseItemGuid &= "'" & v & "'"
      End Sub

      Public ReadOnly Property WarehouseItemGuids As String
        Get
          Return _warehouseItemGuid
        End Get
      End Property

      ''' <summary>
      ''' When True, no warehouse items are created for the line and it is left out of the link
      ''' update, but it still appears on the receiving document.
      ''' </summary>
      Public Overridable ReadOnly Property DropShipment As Boolean
        Get
          Return False
        End Get
      End Property

    End Class

  End Class

End Namespace
