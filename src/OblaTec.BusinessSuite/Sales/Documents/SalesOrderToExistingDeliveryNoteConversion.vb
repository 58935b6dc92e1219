' Copies sales-order lines into a delivery note that already exists. When the delivery note
' already holds a line for a given order line, that line is not copied again; the order quantity
' is added to the existing line instead. The constructor builds a map from source order-line ID to
' the existing target line. That one map decides which lines are left out of the binary copy,
' which product lines are merged and which are copied, how parent IDs are resolved, and which IDs
' the item translator maps to existing GUIDs.
Imports Nortavex.Business.Sales.Documents
Imports Nortavex.Business.Sales.Taxes
Imports OblaTec.BusinessSuite.Purchases
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Scripting
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Shared
Imports Nortavex.ObjectModel
Imports Nortavex.ObjectModel.Queries
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports Nortavex.Business

Namespace Sales.Documents
    Public Class SalesOrderToExistingDeliveryNoteConversion
        Inherits SalesDocumentToExistingDocumentConversionBase
        ''' <summary>
        ''' Links one source order line to the delivery-note line that already refers to it, by both
        ''' ID and GUID.
        ''' </summary>
        Protected Class SalesDocumentItemInfo
            Public SourceItemId As Int64
            Public TargetItemGuid As String
            Public TargetItemId As Int64

            Public Sub New(sourceItemId As Long, targetItemGuid As String, targetItemId As Long)
                Me.SourceItemId = sourceItemId
                Me.TargetItemGuid = targetItemGuid
                Me.TargetItemId = targetItemId
            End Sub
        End Class
        ''' <summary>
        ''' Keyed by source order-line ID; filled once in the constructor and read by the overrides
        ''' below.
        ''' </summary>
        Dim existingItems As Dictionary(Of Int64, SalesDocumentItemInfo)

        Public Sub New(Application As Application, Portal As OblaTec.BW2Browser.Portal, aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String, targetDocument As OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase, nodeOrder As Decimal, nodeOrderStep As Decimal)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid, targetDocument, nodeOrder, nodeOrderStep)
            ' Only target lines with a non-zero source-order reference are loaded. If several
            ' target lines point to the same order line, the first row returned wins and the later
            ' ones are ignored.
            Dim sql As String = "SELECT SalesDocumentItem_ID, SalesDocumentItem_SourceOrder_SalesDocumentItem_ID, Item_Guid " &
                " FROM terpSalesDocumentsItems " &
                " INNER JOIN tbw2Items ON Item_ID = SalesDocumentItem_ID" &
                " WHERE SalesDocumentItem_SalesDocument_ID = " & targetDocument.ID &
                " AND SalesDocumentItem_SourceOrder_SalesDocumentItem_ID <> 0"
            Dim t = Portal.GetTableNoCacheUpdate(sql)
            existingItems = New Dictionary(Of Long, SalesDocumentItemInfo)
            For i As Integer = 0 To t.RowCount - 1
                Dim targetItemId As Int64 = t.GetValueAsInt64(i, "SalesDocumentItem_ID")
                Dim targetItemGuid As String = t.GetValueAsString(i, "Item_Guid")
                Dim sourceItemId As Int64 = t.GetValueAsInt64(i, "SalesDocumentItem_SourceOrder_SalesDocumentItem_ID")
                If Not existingItems.ContainsKey(sourceItemId) Then
                    existingItems.Add(sourceItemId, New SalesDocumentItemInfo(sourceItemId, targetItemGuid, targetItemId))
                End If
            Next
        End Sub

        Protected Overrides Function GetDocumentItemsForBinaryCopy(lineRestrictions As System.Collections.Generic.List(Of Long)) As List(Of Long)
            Dim idList = MyBase.GetDocumentItemsForBinaryCopy(lineRestrictions)
            If idList Is Nothing Then Return Nothing
            ' Order lines already present in the delivery note are removed from the binary copy so
            ' they are not duplicated.
            idList.RemoveAll(Function(x) existingItems.Keys.Contains(x))
            Return idList
        End Function

        Protected Overrides Sub CopyDocumentItem(sbi As SalesPurchaseBase.Documents.DocumentBase, tbi As SalesPurchaseBase.Documents.DocumentBase, sourceLine As BusinessItem, quantityCorrections As System.Collections.Generic.Dictionary(Of Long, Decimal), dbs As OblaTec.BW2Browser.Database.DBScript)
            ' Lines of the first GUID are merged into an existing line when one refers to them and
            ' are otherwise copied as new. Lines of the other two GUIDs go through
            ' CopyDiscountItem, and lines of any other business object are not copied.
            If sourceLine.BusinessObject.GUID = "2302b62e-6a2e-4d5c-b2de-599054c823e8" Then
                If existingItems.ContainsKey(sourceLine.ID) Then
                    AddToProductDocumentItem(sbi, tbi, sourceLine, quantityCorrections, existingItems, dbs)
                Else
                    CopyProductDocumentItem(sbi, tbi, sourceLine, quantityCorrections, dbs)
                End If
            ElseIf sourceLine.BusinessObject.GUID = "d4dff730-df13-4574-a6c3-d61c80693d06" OrElse sourceLine.BusinessObject.GUID = "02828481-72fe-4fc4-b90c-e6c9b03adcac" Then
                CopyDiscountItem(sbi, tbi, sourceLine, dbs)
            End If
        End Sub

        ''' <summary>
        ''' Works on the dictionary passed in, not the field of the same name. It must contain
        ''' sourceLine.ID, otherwise the lookup throws.
        ''' </summary>
        Protected Overridable Function AddToProductDocumentItem(sbi As DocumentBase, tbi As DocumentBase, sourceLine As BusinessItem, quantityCorrections As System.Collections.Generic.Dictionary(Of Long, Decimal), existingItems As Dictionary(Of Long, SalesDocumentItemInfo), dbs As OblaTec.BW2Browser.Database.DBScript) As String
            Dim targetLine As DocumentItemBase = Nothing
            Try
                targetLine = CType(tbi.OpenItem(existingItems(sourceLine.ID).TargetItemId), DocumentItemBase)
                ' Totals refresh is switched off for this line's save; the quantity is updated
                ' through the script afterwards.
                targetLine.DoNotRefreshTotals = True
                ' The source quantity is replaced by a correction when one exists for this line,
                ' then added to the target's current quantity: target 5, source 3 corrected to 2
                ' gives 7.
                Dim quantity As Decimal = sourceLine.Properties("SalesDocumentItem_Quantity").Value
                If quantityCorrections IsNot Nothing AndAlso quantityCorrections.ContainsKey(sourceLine.ID) Then
                    Dim correctedQuantity As Decimal = quantityCorrections.Item(sourceLine.ID)
                    If correctedQuantity <> quantity Then
                        quantity = correctedQuantity
                    End If
                End If
                targetLine.Properties("SalesDocumentItem_Quantity").Value = targetLine.Properties("SalesDocumentItem_Quantity").ValueAsDecimal + quantity

                ' The hook runs before the save, so changes a subclass makes to targetLine are
                ' written with it.
                OnExistingItemUpdated(tbi, sbi, sourceLine, targetLine)

                targetLine.SaveAndCloseToDBScript(dbs)

                ProductBase.UpdateQuantity(dbs, Prefix, TargetDocumentCode, targetLine.ID.ToString)

                Return targetLine.GUID
            Finally
                ' Closes the line even when an exception is thrown, unless the save already closed
                ' it.
                If targetLine IsNot Nothing AndAlso Not targetLine.IsClosed Then targetLine.Close()
            End Try
        End Function

        Protected Overrides Sub SetDocumentItemParentItemId(sourceLine As BusinessItem, targetLine As DocumentItemBase)
            ' A parent ID of 0 leaves the target without a parent. A parent already in the
            ' delivery note is linked by its real ID; any other parent is linked by a ResolveID
            ' built from the GUID of its newly copied counterpart, to be resolved later.
            Dim parentId As Int64 = sourceLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value
            If parentId <> 0 Then
                If existingItems.ContainsKey(parentId) Then
                    targetLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value = existingItems(parentId).TargetItemId
                Else
                    targetLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value = New ResolveID(New ItemUniqueId(sourceIdToTargetGuidMap.Item(parentId)))
                End If
            End If
        End Sub


        ''' <summary>
        ''' Empty extension point called by AddToProductDocumentItem for each merged line.
        ''' </summary>
        Protected Overridable Sub OnExistingItemUpdated(tbi As DocumentBase, sbi As DocumentBase, sourceLine As BusinessItem, targetLine As BusinessItem)

        End Sub

        Protected Overrides Function GetItemTranslatorInfo(sbi As SalesPurchaseBase.Documents.DocumentBase, tbi As SalesPurchaseBase.Documents.DocumentBase, lineRestrictions As List(Of Long)) As Portal.ItemTranslatorInfo
            Dim iti = MyBase.GetItemTranslatorInfo(sbi, tbi, lineRestrictions)
            ' Registering each existing pair makes references to those order lines translate to
            ' the existing delivery-note lines rather than to new ones.
            For Each id As Int64 In existingItems.Keys
                iti.AddTranslateIDToGuid(id, existingItems.Item(id).TargetItemGuid)
            Next
            Return iti
        End Function
    End Class

End Namespace
