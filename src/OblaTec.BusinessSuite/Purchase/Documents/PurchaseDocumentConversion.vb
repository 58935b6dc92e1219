' The purchase version of a document conversion. It supplies the name prefix, the lists of item
' business object GUIDs, the edit status for new documents and the copy of each product line.
' ConvertDocumentsToDbs wraps the base conversion. When the source is a request for quotation, it
' adds a handler that closes the source after its items are copied. The handler is removed in a
' Finally block, so reusing the instance does not add it twice. CopyProductDocumentItem builds
' each target line, writes it into the DBScript and queues a quantity update. Parent links are
' resolved through sourceIdToTargetGuidMap, so a parent's entry must already be in that map when
' its child is copied.
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.Business.Constants

Namespace Purchase.Documents
    Public Class PurchaseDocumentConversion
        Inherits Conversion

        Protected Overrides ReadOnly Property Prefix As String
            Get
                Return "Purchase"
            End Get
        End Property

        Protected Overrides ReadOnly Property BinaryCopyItemBOGuids As String()
            Get
                Return New String() {"7cf4fe98-6f4b-4e6a-876f-ea82ef421729",
                                               "4ab90e19-824d-4d4b-b281-0976ff54e19e",
                                               "47810ff4-c0b8-4ccf-bf2b-0a28b6708e36"}
            End Get
        End Property

        Protected Overrides ReadOnly Property CopyItemBOGuids As String()
            Get
                ' This GUID is the same one that CopyDocumentItem and ProcessTo_Base.IsEditable
                ' test.
                Return New String() {"0fb786a4-8f12-4287-b413-9b0b65c2b669"}
            End Get
        End Property

        Protected Overrides ReadOnly Property NewDocumentEditStatus As Long
            Get
                ' Every document created by this conversion starts with the InProcess edit status.
                Return DocumentBase.DocumentStatus.ID.InProcess
            End Get
        End Property

        Public Sub New(Application As BW2Browser.Application, Portal As BW2Browser.Portal, aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
        End Sub

        Protected Overridable Sub AddDefaultHandlers()
            ' AddDefaultHandlers and RemoveDefaultHandlers test the same condition, so
            ' SourceDocumentCode must not change between the two calls. If it did, the handler
            ' would stay attached.
            If SourceDocumentCode = "RequestForQuotation" Then AddHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_SourceRequestForQuotation
        End Sub

        Protected Overridable Sub RemoveDefaultHandlers()
            If SourceDocumentCode = "RequestForQuotation" Then RemoveHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_SourceRequestForQuotation
        End Sub

        Public Overrides Function ConvertDocumentsToDbs(originalDocumentIds As IEnumerable(Of Long), lineRestrictions As List(Of Long), quantityCorrections As Dictionary(Of Long, Decimal), dbs As DBScript) As String
            Dim newDocumentUniqueId As String = Nothing
            ' The Finally block removes the handler even if the base conversion throws.
            Try
                AddDefaultHandlers()
                newDocumentUniqueId = MyBase.ConvertDocumentsToDbs(originalDocumentIds, lineRestrictions, quantityCorrections, dbs)
            Finally
                RemoveDefaultHandlers()
            End Try
            Return newDocumentUniqueId
        End Function

        Protected Overrides Sub CopyDocumentItem(sbi As SalesPurchaseBase.Documents.DocumentBase,
                                               tbi As SalesPurchaseBase.Documents.DocumentBase,
                                               sourceLine As BusinessItem,
                                               quantityCorrections As Dictionary(Of Long, Decimal),
                                               dbs As DBScript)

            ' Lines of any other business object type are not copied by this override.
            If sourceLine.BusinessObject.GUID = "0fb786a4-8f12-4287-b413-9b0b65c2b669" Then CopyProductDocumentItem(CType(sbi, DocumentBase), CType(tbi, DocumentBase), sourceLine, quantityCorrections, dbs)

        End Sub

        Protected Overridable Function CopyProductDocumentItem(sbi As DocumentBase,
                                             tbi As DocumentBase,
                                             sourceLine As BusinessItem,
                                             quantityCorrections As Dictionary(Of Long, Decimal),
                                             dbs As DBScript) As String

            ' These fields are copied from the source line only where they exist on it. Any field
            ' that is missing keeps the default of the target line.
            Dim productProperties As String() = {
                "PurchaseDocumentItem_Product_ID",
                "PurchaseDocumentItem_ProductVariant_ID",
                "PurchaseDocumentItem_RequiresDelivery",
                "PurchaseDocumentItem_Quantity",
                "PurchaseDocumentItem_PrizeDimension",
                "PurchaseDocumentItem_Priority_Dimension_ID",
                "PurchaseDocumentItem_Flag_Dimension_ID",
                "PurchaseDocumentItem_NodeOrder",
                "PurchaseDocumentItem_Project_ID",
                "PurchaseDocumentItem_ProjectTask_ID",
                "PurchaseDocumentItem_Taxcode_ID",
                "PurchaseDocumentItem_FinancialAccount_ID",
                "PurchaseDocumentItem_BusinessUnit_Dimension_ID",
                "PurchaseDocumentItem_CostUnit_ID",
                "PurchaseDocumentItem_ProfitCenter_Dimension_ID",
                "PurchaseDocumentItem_DeliveryDate",
                "PurchaseDocumentItem_WishDeliveryDate",
                "PurchaseDocumentItem_Description",
                "PurchaseDocumentItem_Name",
                "PurchaseDocumentItem_Name2",
                "PurchaseDocumentItem_Reference",
                "PurchaseDocumentItem_Personnel_ID",
                "PurchaseDocumentItem_Warehouse_ID",
                "PurchaseDocumentItem_SourceOffer_PurchaseDocumentItem_ID",
                "PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID",
                "PurchaseDocumentItem_SourceDeliveryNote_PurchaseDocumentItem_ID",
                "PurchaseDocumentItem_SourceRequestForQuotation_PurchaseDocumentItem_ID"
            }

            Dim tbiit As DocumentItemBase = tbi.CreateItem(sourceLine.BusinessObject.GUID, False)
            tbiit.DoNotRefreshTotals = True
            ' An ID of 0 means the target document has not been saved yet. The parent link is then
            ' given as a ResolveID built from its unique ID instead of a numeric ID.
            If tbi.ID = 0 Then
                tbiit.Properties("PurchaseDocumentItem_PurchaseDocument_ID").Value = New BW2Browser.BusinessObjects.ResolveID(tbi.UniqueId, True)
            Else
                tbiit.Properties("PurchaseDocumentItem_PurchaseDocument_ID").Value = tbi.ID
            End If
            SetDocumentItemParentItemId(sourceLine, tbiit)
            ' The explicit pricing flag is copied only if PreserveExplicitPrices is set. Otherwise
            ' the target keeps its own default, and that value decides below whether price and
            ' discount are copied.
            If PreserveExplicitPrices Then
                tbiit.Properties("PurchaseDocumentItem_ExplicitPrizing").Value = sourceLine.Properties("PurchaseDocumentItem_ExplicitPrizing").Value
            End If
            For Each pr As String In productProperties
                If sourceLine.Properties.Exists(pr) Then
                    tbiit.Properties(pr).Value = sourceLine.Properties(pr).Value
                End If
            Next
            For Each p In tbiit.Properties.GetProperties
                ' Every other writable property is copied by name from the source line.
                If Not p.Name.StartsWith("PurchaseDocumentItem_") AndAlso Not p.Name.StartsWith("Item_") AndAlso p.ReadOnly = False Then 'Properties, die explizit gesetzt wurden, nicht überschreiben
                    p.Value = sourceLine.Properties(p.Name).Value
                End If
            Next
            ' With Prefix "Purchase" and SourceDocumentCode "Offer", this gives
            ' "PurchaseDocumentItem_SourceOffer_PurchaseDocumentItem_ID". That field is then set
            ' to the source line's own ID, replacing the value the loop above copied.
            Dim sbiPropertyName As String = Prefix & "DocumentItem_Source" & SourceDocumentCode & "_" & Prefix & "DocumentItem_ID"
            If tbiit.Properties.Exists(sbiPropertyName) Then tbiit.Properties(sbiPropertyName).Value = sourceLine.ID
            'Set product related properties
            If CType(tbiit.Properties("PurchaseDocumentItem_ExplicitPrizing").Value, Boolean) Then
                tbiit.Properties("PurchaseDocumentItem_Prize").Value = sourceLine.Properties("PurchaseDocumentItem_Prize").Value
                tbiit.Properties("PurchaseDocumentItem_DiscountPercent").Value = sourceLine.Properties("PurchaseDocumentItem_DiscountPercent").Value
            End If

            ' A correction is used only when it differs from the source quantity. With a source
            ' quantity of 10, a correction of 4 sets the target to 4, and a correction of 10
            ' leaves the copied 10 as it is.
            If quantityCorrections IsNot Nothing AndAlso quantityCorrections.ContainsKey(sourceLine.ID) Then
                Dim expectedQuantity As Decimal = quantityCorrections(sourceLine.ID)
                Dim originalQuantity As Decimal = CType(sourceLine.Properties("PurchaseDocumentItem_Quantity").Value, Decimal)
                If expectedQuantity <> originalQuantity Then
                    tbiit.Properties("PurchaseDocumentItem_Quantity").Value = expectedQuantity
                End If
            End If
            ' Runs before the save, so changes made in OnItemCreated are stored with the line.
            OnItemCreated(tbi, sbi, sourceLine, tbiit)
            ' The line is written into the DBScript rather than to the database directly. The
            ' quantity update that follows refers to it through a resolver string built from its
            ' GUID within the same script.
            tbiit.SaveAndCloseToDBScript(dbs, False)
            '' Update quantity
            ProductBase.UpdateQuantity(dbs, Prefix, TargetDocumentCode, ResolveID.GetResolverString(dbs, tbiit.GUID), False)
            Return tbiit.GUID
        End Function

        Protected Overridable Sub SetDocumentItemParentItemId(sourceLine As BusinessItem, targetLine As DocumentItemBase)
            ' A parent ID of 0 means the line has no parent, and the target line is then left
            ' without a parent link.
            Dim sourceParentPositionId As Long = CType(sourceLine.Properties("PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID").Value, Long)
            If sourceParentPositionId <> 0 Then
                targetLine.Properties("PurchaseDocumentItem_Parent_PurchaseDocumentItem_ID").Value = New BW2Browser.BusinessObjects.ResolveID(New Nortavex.ObjectModel.ItemUniqueId(sourceIdToTargetGuidMap(sourceParentPositionId)))
            End If
        End Sub

        Protected Overrides Function CreateTargetDocument(sbi As SalesPurchaseBase.Documents.DocumentBase, targetDocumentBOGuid As String) As SalesPurchaseBase.Documents.DocumentBase
            Dim tbi As SalesPurchaseBase.Documents.DocumentBase = MyBase.CreateTargetDocument(sbi, targetDocumentBOGuid)
            ' Every new target gets today as its delivery date, replacing any value the base class
            ' set.
            tbi.Properties($"{Prefix}Document_TargetDeliveryDate").Value = Date.Today.Date
            Return tbi
        End Function

        Protected Sub AfterCopyItems_SourceRequestForQuotation(tbi As BusinessItem, sbi As BusinessItem, lineRestrictions As List(Of Long), quantityCorrections As Dictionary(Of Long, Decimal), dbs As DBScript)
            ' Runs only for request-for-quotation sources. After the items are copied, the source
            ' document's edit status is set to Closed.
            sbi.Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Closed
        End Sub

    End Class
End Namespace
