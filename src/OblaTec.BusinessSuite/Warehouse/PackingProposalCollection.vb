' Models a proposed pick from warehouse place items. Each PackingProposalItem pairs one warehouse
' item with its quantity on hand and the quantity chosen for packing.
' PackingProposalItemCollection groups the items for one product variant and totals both amounts.
' A chosen Quantity is checked against AvailableQuantity when it is assigned, so the available
' amount must be in place before Quantity is set.
Namespace Warehouse
Public Class PackingProposalItem
    Public ReadOnly WarehouseItemId As Nortavex.ObjectModel.ItemUniqueId
    Public ReadOnly CompanySiteId As Long
    Public ReadOnly WarehouseId As Long

    ''' <summary>
    ''' Upper bound for m_Quantity, but only the Quantity setter compares against it.
    ''' </summary>
    Private m_AvailableQuantity As Decimal
    Public ReadOnly DateIn As Date
    Public ReadOnly SerialNumber As String
    Public ReadOnly BatchNumber As String

    Private m_Quantity As Decimal
    Public Property Quantity As Decimal
        Get
            Return m_Quantity
        End Get
        Set(value As Decimal)
            ' A value equal to the available amount is allowed: with 5 available, 5 is accepted
            ' and 5.01 throws.
            If value > m_AvailableQuantity Then
                Throw New ArgumentException(String.Format("Packing proposal quantity should be smaller than available quality. Quality {0:f2}, available {1:f2}", value, m_AvailableQuantity))
            End If
            m_Quantity = value
        End Set
    End Property
    Public Property AvailableQuantity As Decimal
        Get
            Return m_AvailableQuantity
        End Get
        Set(value As Decimal)
            m_AvailableQuantity = value
        End Set
    End Property
    ''' <summary>
    ''' CompanySiteId, WarehouseId, DateIn, SerialNumber and BatchNumber keep their defaults (0, the
    ''' default date, Nothing), and Quantity starts at 0.
    ''' </summary>
    Public Sub New(ByVal itemId As Nortavex.ObjectModel.ItemUniqueId, availableQuantity As Decimal)
        Me.WarehouseItemId = itemId
        Me.m_AvailableQuantity = availableQuantity
    End Sub
    Public Sub New(itemId As Nortavex.ObjectModel.ItemUniqueId, availableQuantity As Decimal, companySiteId As Long, warehouseId As Long, dateIn As Date, serialNumber As String, batchNumber As String)
        Me.New(itemId, availableQuantity)
        Me.CompanySiteId = companySiteId
        Me.WarehouseId = warehouseId
        Me.DateIn = dateIn
        Me.SerialNumber = serialNumber
        Me.BatchNumber = batchNumber
    End Sub
    ''' <summary>
    ''' Reads row i of a warehouse place item table by column name. Each conversion throws if its
    ''' column value cannot be converted, so the row must hold every WarehousePlaceItem_ column used
    ''' here. Quantity starts at 0.
    ''' </summary>
    Public Sub New(ByVal tbWarehouseItems As BW2Browser.Tools.Table, i As Integer)
        CompanySiteId = CLng(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_CompanySite_ID"))
        WarehouseId = CLng(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_Warehouse_ID"))
        WarehouseItemId = New Nortavex.ObjectModel.ItemUniqueId(CLng(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_ID")))
        AvailableQuantity = CDec(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_Quantity"))
        DateIn = CType(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_DateIn"), Date)
        SerialNumber = CStr(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_SerialNumber"))
        BatchNumber = CStr(tbWarehouseItems.GetValue(i, "WarehousePlaceItem_BatchNumber"))
    End Sub
End Class
''' <summary>
''' Add and AddRange append items as given; they do not check items against ProductVariantId and do
''' not drop duplicates.
''' </summary>
Public Class PackingProposalItemCollection
    Implements IEnumerable(Of PackingProposalItem)

    Private m_Items As New List(Of PackingProposalItem)
    Public ReadOnly ProductVariantId As Long

    Public Sub New(productVariantId As Long)
        Me.ProductVariantId = productVariantId
    End Sub

    ''' <summary>
    ''' Sum of the chosen quantities: items with 4 and 2 give 6, and an empty collection gives 0.
    ''' </summary>
    Public ReadOnly Property Quantity As Decimal
        Get
            Return m_Items.Sum(Function(x) x.Quantity)
        End Get
    End Property
    Public ReadOnly Property AvailableQuantity As Decimal
        Get
            Return m_Items.Sum(Function(x) x.AvailableQuantity)
        End Get
    End Property

    Public Sub Add(ByVal item As PackingProposalItem)
        m_Items.Add(item)
    End Sub
    Public Sub AddRange(items As IEnumerable(Of PackingProposalItem))
        m_Items.AddRange(items)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of PackingProposalItem) Implements IEnumerable(Of PackingProposalItem).GetEnumerator
        Return m_Items.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Items.GetEnumerator()
    End Function
End Class
End Namespace
