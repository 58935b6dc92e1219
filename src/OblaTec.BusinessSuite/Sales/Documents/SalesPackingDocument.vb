' Adapts a sales document to the warehouse packing-document base, with a nested item class that
' wraps each sales document line. One constructor uses a document the caller keeps open; the other
' opens the document itself and marks it as owned. Both load lines through LoadDocumentItems. That
' method requires the delivering edit status and asks the subclass factory to open each line.
' Properties read live from the underlying business items, except the product variant, which is
' cached. Close releases the document only when this object opened it.
Imports System
Imports System.Collections.Generic
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business.Constants

Namespace Sales.Documents
    ''' <summary>
    ''' SalesDocument as packinglist helper class
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class SalesPackingDocument
        Inherits BusinessSuite.Warehouse.PackingDocument

        Protected m_biSalesDocument As BusinessItem
        ''' <summary>
        ''' True only when the ID constructor opened the document; it decides whether Close also
        ''' closes it.
        ''' </summary>
        Protected m_OwnsDocument As Boolean

        ''' <summary>
        ''' Create a sales order) packing list - usually delivery note after its generated
        ''' </summary>
        ''' <param name="biSalesDocument">Sales document (usually opened sales order)</param>
        ''' <param name="salesDocumentItemIds">Sales document line items - entries from terpProducts</param>
        ''' <remarks>
        ''' When using this constructor, the caller is responsible for opening and keeping
        ''' the salesDocument open. When the caller wants to let the class release the document
        ''' use the constructor using (long, long) instead.
        ''' </remarks>
        Public Sub New(ByVal biSalesDocument As BusinessItem, ByVal salesDocumentItemIds As IEnumerable(Of Long))
            ' m_OwnsDocument stays False here, so Close will not release the caller's document.
            m_biSalesDocument = biSalesDocument
            LoadDocumentItems(salesDocumentItemIds)
        End Sub

        ''' <summary>
        ''' Create a sales order packing list - usually delivery note after its generated
        ''' </summary>
        ''' <param name="salesDocumentId">Sales document id (usually sales order)</param>
        ''' <param name="salesDocumentItemIds">Sales document line items - entries from terpProducts</param>
        ''' <remarks>
        ''' When using this constructor, the class opens and releases the sales document.
        ''' When the caller wants to handle this itself, use the constructor using (BusinessItem, long) instead.
        ''' </remarks>
        Public Sub New(ByVal salesDocumentId As Long, ByVal salesDocumentItemIds As IEnumerable(Of Long))
            ' Set before opening, so a later Close releases the document this constructor opened.
            m_OwnsDocument = True
            m_biSalesDocument = Portal.CurrentInstance.OpenItem(salesDocumentId, BusinessItem.OpenStyle.Normal, Nothing)
            Try
                LoadDocumentItems(salesDocumentItemIds)
            Catch ex As Exception
                ' The object never reaches the caller when loading fails, so the document this
                ' constructor opened is closed here before the exception is rethrown.
                m_biSalesDocument.Close()

                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Bulk load the document items for given id-s
        ''' </summary>
        ''' <param name="salesDocumentItemIds"></param>
        ''' <remarks></remarks>
        Protected Sub LoadDocumentItems(ByVal salesDocumentItemIds As IEnumerable(Of Long))
            Try
                ' Counts all product-line items of the document, not only the requested ones. Here
                ' the count is used only in the trace message.
                m_TotalDocumentItemCount = CInt(m_biSalesDocument.Portal.GetSQLValue("SELECT COUNT(*) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & m_biSalesDocument.ID & " AND SalesDocumentItem_BOID = " & Nortavex.Business.Constants.Sales.Objects.ProductLine.Id))
                Dim documentStatus = CLng(m_biSalesDocument.Properties("SalesDocument_Edit_Status_Dimension_ID").Value)
                ' The status is checked before any line is opened, so a wrong status leaves
                ' nothing to close.
                If documentStatus <> Nortavex.Business.Constants.Sales.Dimensions.EditStatusDelivering.Id Then
                    Throw New InvalidOperationException(String.Format("Sales document is in a wrong status for packing. Excepted status: {0}, actual status: {1}", m_biSalesDocument.Portal.Cache.GetItemTextMedium(Nortavex.Business.Constants.Sales.Dimensions.EditStatusDelivering.Id), m_biSalesDocument.Portal.Cache.GetItemTextMedium(documentStatus)))
                End If
                ' load items
                For Each salesDocumentItemId As Long In salesDocumentItemIds
                    ' Each ID is opened through the subclass factory. Duplicate IDs are not
                    ' filtered out.
                    Me.AddItem(CreateSalesPackingDocumentItem(m_biSalesDocument, salesDocumentItemId))
                Next
                ts.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Loaded sales document {0} into a packing document with {1} from total {2} product document items", CInt(m_biSalesDocument.Properties("SalesDocument_Number").Value), Me.ItemCount, m_TotalDocumentItemCount)
            Catch ex As Exception
                ts.TraceEvent(System.Diagnostics.TraceEventType.Error, 0, "Failed to load sales document items into packing document: {0}", ex)
                ' Lines added before the failure are closed. In the owning case, the document
                ' itself is closed by the constructor's catch.
                CloseDocumentItems()

                Throw
            End Try
        End Sub

        Public Overrides ReadOnly Property Id As Long
            Get
                Return m_biSalesDocument.ID
            End Get
        End Property

        Public Overrides ReadOnly Property CompanyId As Long
            Get
                Return CLng(m_biSalesDocument.Properties("SalesDocument_Company_ID").Value)
            End Get
        End Property

        Public Overrides ReadOnly Property CompanySiteId As Long
            Get
                Return CLng(m_biSalesDocument.Properties("SalesDocument_CompanySite_ID").Value)
            End Get
        End Property

        Public Overrides ReadOnly Property TargetDeliveryDate As Date?
            Get
                ' An empty date property gives Nothing instead of a date value.
                If Me.m_biSalesDocument.Properties("SalesDocument_TargetDeliveryDate").IsEmpty Then
                    Return Nothing
                End If
                Return Me.m_biSalesDocument.Properties("SalesDocument_TargetDeliveryDate").ValueAsDateTime
            End Get
        End Property

        ''' <summary>
        ''' Subclasses supply the concrete line type. The nested item constructor checks that the
        ''' line belongs to this document.
        ''' </summary>
        Protected MustOverride Function CreateSalesPackingDocumentItem(ByVal biSalesDocument As BusinessItem, ByVal salesDocumentItemId As Long) As SalesPackingDocumentItem

        Public Overrides Sub SaveAndCloseToDBScript(ByVal dbs As DBScript)
            MyBase.SaveAndCloseToDBScript(dbs)

            ' The base's work is queued first, then the sales document, both into the same script.
            m_biSalesDocument.SaveAndCloseToDBScript(dbs, False)
        End Sub

        Public Overrides Sub Close()
            ' The base closes its items first; the document is closed afterwards and only when
            ' owned.
            MyBase.Close()
            If m_OwnsDocument Then
                m_biSalesDocument.Close()
            End If
        End Sub

        ''' <summary>
        ''' Wraps one product line opened through the parent document's business item.
        ''' </summary>
        Public MustInherit Class SalesPackingDocumentItem
            Inherits BusinessSuite.Warehouse.PackingDocument.PackingDocumentItem

            Private m_ProductVariantId As Long
            Protected m_biSalesDocumentItem As BusinessItem

            ''' <summary>
            ''' Constructor
            ''' </summary>
            ''' <param name="biSalesDocument"></param>
            ''' <param name="salesDocumentItemId"></param>
            ''' <remarks></remarks>
            Public Sub New(ByVal document As SalesPackingDocument, ByVal biSalesDocument As BusinessItem, ByVal salesDocumentItemId As Long)
                MyBase.New(document)

                ' The line is opened as a product-line object through the parent document.
                m_biSalesDocumentItem = biSalesDocument.OpenItem(salesDocumentItemId, Nortavex.Business.Constants.Sales.Objects.ProductLine.Id, BusinessItem.OpenStyle.Normal)
                Dim salesDocumentId = CLng(m_biSalesDocumentItem.Properties("SalesDocumentItem_SalesDocument_ID").Value)
                ' A line from another document is closed before the throw, so no open item is left
                ' behind. The loader's catch then closes the lines added earlier.
                If salesDocumentId <> biSalesDocument.ID Then
                    m_biSalesDocumentItem.Close()
                    Throw New InvalidOperationException(String.Format("Wrong document id in sales document item. Item id {0}, expected document id: {1}, actual document id: {2}", salesDocumentItemId, biSalesDocument.ID, salesDocumentId))
                End If
                ' The variant ID is read once here, while the other properties are read from the
                ' item on each access.
                m_ProductVariantId = CLng(m_biSalesDocumentItem.Properties("SalesDocumentItem_ProductVariant_ID").Value)
            End Sub

            ''' <summary>
            ''' Close errors are traced and swallowed, so closing the remaining items can continue.
            ''' </summary>
            Public Overrides Sub Close()
                Try
                    m_biSalesDocumentItem.Close()
                Catch ex As Exception
                    ts.TraceEvent(System.Diagnostics.TraceEventType.Error, 0, "Failed to close sales document item from a packing document item: {0}", ex)
                End Try
            End Sub

            Public Overrides ReadOnly Property Id As Long
                Get
                    Return m_biSalesDocumentItem.ID
                End Get
            End Property

            Public Overrides ReadOnly Property ProductVariantId As Long
                Get
                    Return m_ProductVariantId
                End Get
            End Property

            Public Overrides ReadOnly Property WarehouseId As Long
                Get
                    Return CLng(m_biSalesDocumentItem.Properties("SalesDocumentItem_Warehouse_ID").Value)
                End Get
            End Property

            Public Overrides ReadOnly Property TargetDeliveryDate As Date?
                Get
                    If Me.m_biSalesDocumentItem.Properties("SalesDocumentItem_TargetDeliveryDate").IsEmpty Then
                        Return Nothing
                    End If
                    Return Me.m_biSalesDocumentItem.Properties("SalesDocumentItem_TargetDeliveryDate").ValueAsDateTime
                End Get
            End Property

            Public Overrides Property DeliveredQuantity As Decimal
                Get
                    Return CDec(Me.m_biSalesDocumentItem.Properties("SalesDocumentItem_Delivered_Quantity").Value)
                End Get

                Set(value As Decimal)
                    ' Written through ManagedValue so the sales document item registers the change
                    ' and saves it.
                    Me.m_biSalesDocumentItem.Properties("SalesDocumentItem_Delivered_Quantity").ManagedValue = value
                End Set
            End Property

            Public Overrides ReadOnly Property Quantity As Decimal
                Get
                    Return CDec(Me.m_biSalesDocumentItem.Properties("SalesDocumentItem_Quantity").Value)
                End Get
            End Property

            Public Overrides Sub SaveAndCloseToDBScript(ByVal dbs As DBScript)
                MyBase.SaveAndCloseToDBScript(dbs)

                ' The base's work is queued before the sales document item is saved and closed
                ' into the same script.
                m_biSalesDocumentItem.SaveAndCloseToDBScript(dbs, False)
            End Sub

            Public Overrides ReadOnly Property RequiresDelivery As Boolean
                Get
                    'also delivery, if part/variant is not configured for delivery status
                    Return CBool(Me.m_biSalesDocumentItem.Properties("SalesDocumentItem_RequiresDelivery").Value)
                End Get
            End Property

        End Class

    End Class
End Namespace
