' Records the quantity that was required and the proposal items that were selected, so a handler
' can compare the two. SelectedQuantity is not stored but is read from the item collection's total
' each time it is asked for.
Namespace Warehouse
    Public Class InsufficientQuantityPackingException
        Inherits PackingException

        Private m_RequiredQuantity As Decimal
        Private m_WarehouseItems As PackingProposalItemCollection

        Public ReadOnly Property RequiredQuantity As Decimal
            Get
                Return m_RequiredQuantity
            End Get
        End Property

        ''' <summary>
        ''' Reflects the collection's current total, so any later change to item quantities shows up
        ''' here rather than the value at construction.
        ''' </summary>
        Public ReadOnly Property SelectedQuantity As Decimal
            Get
                Return WarehouseItems.Quantity
            End Get
        End Property

        Public ReadOnly Property WarehouseItems As PackingProposalItemCollection
            Get
                Return m_WarehouseItems
            End Get
        End Property

        Public Sub New(requiredQuantity As Decimal, warehouseItems As PackingProposalItemCollection)
            m_WarehouseItems = warehouseItems
            m_RequiredQuantity = requiredQuantity
        End Sub

    End Class
End Namespace
