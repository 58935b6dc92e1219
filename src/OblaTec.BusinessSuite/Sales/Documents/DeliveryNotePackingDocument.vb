' Specializes the sales packing document for delivery notes. Its item factory makes the base build
' delivery-note items, and those items name their own warehouse reference column. After the base
' status step, it sets the document's edit status to Shipping.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.SalesPurchaseBase

Namespace Sales.Documents
    Public Class DeliveryNotePackingDocument
        Inherits SalesPackingDocument

        Public Sub New(biSalesDocument As BusinessItem, salesDocumentItemIds As IEnumerable(Of Long))
            MyBase.New(biSalesDocument, salesDocumentItemIds)
        End Sub

        Public Sub New(ByVal salesDocumentId As Long, salesDocumentItemIds As IEnumerable(Of Long))
            MyBase.New(salesDocumentId, salesDocumentItemIds)
        End Sub

        ''' <summary>
        ''' The base transition runs first and Shipping is written afterwards, so this value
        ''' replaces any edit status the base step put on the loaded sales document.
        ''' </summary>
        Public Overrides Sub SetNextStatus()
            MyBase.SetNextStatus()
            m_biSalesDocument.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = DocumentEditStatus.ID.Shipping
        End Sub

        Protected Overrides Function CreateSalesPackingDocumentItem(ByVal biSalesDocument As BusinessItem, ByVal salesDocumentItemId As Long) As SalesPackingDocumentItem
            Return New DeliveryNotePackingDocumentItem(Me, biSalesDocument, salesDocumentItemId)
        End Function

        Public Class DeliveryNotePackingDocumentItem
            Inherits SalesPackingDocumentItem

            Public Sub New(document As DeliveryNotePackingDocument, biSalesDocument As BusinessItem, salesDocumentItemId As Long)
                MyBase.New(document, biSalesDocument, salesDocumentItemId)
            End Sub

            Public Overrides ReadOnly Property WarehouseItemReferenceColumnName As String
                Get
                    ' Names the warehouse place item column that refers to the sales document item
                    ' for delivery notes. The invoice item type returns a different column, so the
                    ' two kinds of document keep separate warehouse links.
                    Return "WarehousePlaceItem_DeliveryNote_SalesDocumentItem_ID"
                End Get
            End Property
        End Class

    End Class
End Namespace
