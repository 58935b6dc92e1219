' Specializes the sales packing document for invoices. Items are built as invoice packing items,
' which use their own warehouse reference column. Saving an item appends SQL to the caller's
' script. That SQL recomputes the delivered quantity of the order item the invoice item came from,
' then refreshes the delivery status of that order document.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.SalesPurchaseBase

Namespace Sales.Documents
    Public Class InvoicePackingDocument
        Inherits SalesPackingDocument

        Public Sub New(biSalesDocument As BusinessItem, salesDocumentItemIds As IEnumerable(Of Long))
            MyBase.New(biSalesDocument, salesDocumentItemIds)
        End Sub

        Public Sub New(ByVal salesDocumentId As Long, salesDocumentItemIds As IEnumerable(Of Long))
            MyBase.New(salesDocumentId, salesDocumentItemIds)
        End Sub

        ''' <summary>
        ''' Adds nothing to the base status transition. Unlike the delivery-note variant, no edit
        ''' status is written here.
        ''' </summary>
        Public Overrides Sub SetNextStatus()
            MyBase.SetNextStatus()


        End Sub

        Protected Overrides Function CreateSalesPackingDocumentItem(ByVal biSalesDocument As BusinessItem, ByVal salesDocumentItemId As Long) As SalesPackingDocumentItem
            Return New InvoicePackingDocumentItem(Me, biSalesDocument, salesDocumentItemId)
        End Function

        Public Class InvoicePackingDocumentItem
            Inherits SalesPackingDocumentItem

            Public Sub New(document As InvoicePackingDocument, biSalesDocument As BusinessItem, salesDocumentItemId As Long)
                MyBase.New(document, biSalesDocument, salesDocumentItemId)
            End Sub

            Public Overrides ReadOnly Property WarehouseItemReferenceColumnName As String
                Get
                    Return "WarehousePlaceItem_Invoice_SalesDocumentItem_ID"
                End Get
            End Property

            ''' <summary>
            ''' The base statements are queued first, so the queries below run after them within the
            ''' same script.
            ''' </summary>
            Public Overrides Sub SaveAndCloseToDBScript(dbs As DBScript)
                MyBase.SaveAndCloseToDBScript(dbs)

                'Update delivery quantity of source order
                Dim sSQL As String = "SELECT COALESCE(SUM(SalesDocumentItem_Delivered_Quantity),0) AS DeliveredQuantity" &
                    " FROM terpSalesDocumentsItems" &
                    " JOIN terpSalesDocuments ON SalesDocument_ID=SalesDocumentItem_SalesDocument_ID AND SalesDocument_Edit_Status_Dimension_ID<>" & DocumentEditStatus.ID.Deleted &
                    " WHERE SalesDocument_BOID IN (" & SalesPurchaseDocuments.BOID.Invoices("Sales") & ")" &
                    " AND SalesDocumentItem_BOID IN (" & SalesPurchaseDocumentsItems.BOID("Sales") & ")" &
                    " AND SalesDocumentItem_SourceOrder_SalesDocumentItem_ID=(SELECT SalesDocumentItem_SourceOrder_SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID=" & Id & ")"
                ' Sums the delivered quantity over items of non-deleted sales invoices that share
                ' this item's source order item, giving zero when none match. For example, two
                ' invoices delivering 3 and 2 of the same order line give 5.
                dbs.AddSelectFirstOf("DeliveredOnPos", sSQL)

                ' The script fills the result-set placeholder with DeliveredOnPos's value when it
                ' runs. The order line's delivered quantity is therefore replaced by the total
                ' rather than incremented.
                sSQL = "UPDATE terpSalesDocumentsItems" &
                                    " SET SalesDocumentItem_Delivered_Quantity = ([{ResultSet.DeliveredOnPos.DeliveredQuantity}])" &
                                    " WHERE SalesDocumentItem_ID = (SELECT SalesDocumentItem_SourceOrder_SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID=" & Id & ")"

                dbs.AddSQL(sSQL)


                ' Looks up the document that owns the source order item. Its id is passed on as a
                ' placeholder, so the delivery status update targets that order document.
                dbs.AddSelect("OrderDoc",
                              "SELECT SalesDocumentItem_SalesDocument_ID AS Doc_ID" &
                              " FROM terpSalesDocumentsItems" &
                              " WHERE SalesDocumentItem_ID = (SELECT SalesDocumentItem_SourceOrder_SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_ID=" & Id & ")")
                SalesPurchaseBase.Documents.Items.ProductBase.UpdateDocumentDeliveryStatusFromItems(dbs, "Sales", "[{ResultSet.OrderDoc.Doc_ID}]")
            End Sub
        End Class

    End Class
End Namespace
