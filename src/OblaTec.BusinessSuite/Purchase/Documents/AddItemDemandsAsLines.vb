' Turns the item demands selected in the search tree grid into new lines of the parent purchase
' document, and marks each demand as ordered. All of this goes through one database script. Each
' new line takes the demand's order deadline as its delivery date, plus its product, variant and
' quantity. Lines are numbered after the document's current highest node order. Each demand is
' then linked back to the document and to its new line, and Execute commits the lines and the
' demand updates together.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Purchase.Documents

    Public Class AddItemDemandsAsLines

        Inherits OblaTec.BusinessSuite.SalesPurchaseBase.Documents.AddDocumentItems_Base

#Region "Startup events"
        ''' <summary>
        ''' Registers two integer runtime properties for the order warehouse and order account
        ''' alongside those of the base class.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            'Runtime_OrderWarehouse_ID
            Properties.Add("Runtime_OrderWarehouse_ID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
            'Runtime_OrderAccount_ID
            Properties.Add("Runtime_OrderAccount_ID", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        End Sub
#End Region

#Region "Create line from item demands"
        Protected Overrides Sub SaveDocumentItems()
            Dim boids() As Long = Nothing

            ' The IDs come from the rows selected in the search result tree grid.
            Dim DemandIDs As Long() = CType(Host.Control("TreeGridSearchResult"), BW2Browser.Controls.TreeGrid).GetSelectedIDs(boids)

            ' With an empty selection nothing is opened, queued or executed.
            If DemandIDs.Length = 0 Then Exit Sub

            Dim PurchasingDocument As BusinessItem = Me.Parent
            Dim PurchasingID As Long = PurchasingDocument.ID

            Using dbs As DBScript = Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                ' Every statement queued below runs inside this transaction and is committed when
                ' Execute runs, so new lines and demand changes are stored in one go.
                dbs.AddCommitAllTransactionsOnExecute()
                ' Numbering continues after the highest existing node order of this document's
                ' lines; for example, a maximum of 4 gives the selected demands 5, 6 and so on, in
                ' selection order.
                Dim lPos As Integer = CInt(GetSQLValue("SELECT MAX(PurchaseDocumentItem_NodeOrder) FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_PurchaseDocument_ID = " & PurchasingDocument.ID))
                For iDmnd As Integer = 0 To DemandIDs.Length - 1
                    ' Each selected ID is opened as a demand item, and its deadline, variant,
                    ' product and quantity are read before the line is built.
                    Dim bPDI As BusinessItem = PurchasingDocument.OpenItem(DemandIDs(iDmnd))

                    Dim tmp_dDDT As Date = bPDI.Properties("ProductVariantDemandItem_DateOrderDeadline").Value
                    Dim tmp_lProductVariant As Long = bPDI.Properties("ProductVariantDemandItem_ProductVariant_ID").Value
                    Dim tmp_lProduct As Long = bPDI.Properties("ProductVariantDemandItem_Product_ID").Value
                    Dim tmp_decQuantity As Decimal = bPDI.Properties("ProductVariantDemandItem_Quantity").Value

                    ' Create Line
                    Dim Item As BusinessItem = PurchasingDocument.CreateItem("0fb786a4-8f12-4287-b413-9b0b65c2b669", False)
                    Item.Properties.Item("PurchaseDocumentItem_PurchaseDocument_ID").ManagedValue = PurchasingDocument.ID

                    lPos += 1
                    Item.Properties.Item("PurchaseDocumentItem_NodeOrder").ManagedValue = lPos
                    Item.Properties("PurchaseDocumentItem_DeliveryDate").ManagedValue = tmp_dDDT
                    Item.Properties("PurchaseDocumentItem_ProductVariant_ID").ManagedValue = tmp_lProductVariant
                    Item.Properties("PurchaseDocumentItem_Product_ID").ManagedValue = tmp_lProduct
                    Item.Properties("PurchaseDocumentItem_Quantity").ManagedValue = tmp_decQuantity
                    Item.SaveAndCloseToDBScript(dbs, False)

                    ' Modify Demand
                    bPDI.Properties("ProductVariantDemandItem_Status_Dimension_ID").ManagedValue = OblaTec.BusinessSuite.SalesPurchaseBase.DemandItemStatus.ID.Ordered
                    bPDI.Properties("ProductVariantDemandItem_PurchaseDocument_ID").ManagedValue = PurchasingDocument.ID
                    ' The new line is only queued in the script at this point, so the demand
                    ' refers to it through a ResolveID built from its UniqueId rather than a
                    ' numeric ID.
                    bPDI.Properties("ProductVariantDemandItem_PurchaseDocumentItem_ID").ManagedValue = New BW2Browser.BusinessObjects.ResolveID(Item.UniqueId)
                    bPDI.SaveAndCloseToDBScript(dbs, False)
                Next



                ' Execute runs every queued line insert and demand update.
                Try
                    ' An error here is logged and rethrown.
                    dbs.Execute()

                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                    Throw
                End Try

            End Using
        End Sub
#End Region

    End Class

End Namespace
