' Assembles a target document out of several source documents by putting each source's lines under
' its own subtotal line. For each source, CreateSubtotalLine must run first, because it sets
' SubtotalLineGuid. CopyDocumentDiscountLines and both SetParentSubtotalLine overloads read that
' GUID, and they throw InvalidOperationException while it is empty. Subtotal lines get NodeOrder
' values 1, 2, 3… in the order they are created. The table overload maps translate ID -1 to the
' current subtotal GUID, and CleanupSubtotalLineMapping removes that mapping again.
Imports System.Xml
Imports System.Xml.XPath
Imports BW2Client
Imports BW2Client.Schema.Business
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Totals
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Properties
Imports Nortavex
Imports Nortavex.ObjectModel
Namespace Sales.Documents

    Public Class CollectiveConversionService
        ''' <summary>
        ''' Supplies SourceDocumentCode, which is built into the name of the property that links a
        ''' copied line back to its source line.
        ''' </summary>
        Private ReadOnly Conversion As SalesDocumentConversion
        ''' <summary>
        ''' GUID of the most recently created subtotal line; empty until CreateSubtotalLine first
        ''' runs, and overwritten by each later call.
        ''' </summary>
        Protected SubtotalLineGuid As String
        ''' <summary>
        ''' NodeOrder to give the next subtotal line.
        ''' </summary>
        Protected SubtotalLineNodeOrder As Integer
        Public Sub New(conversion As SalesDocumentConversion)
            Me.Conversion = conversion
            ' The first subtotal line gets NodeOrder 1, the second 2, and so on.
            SubtotalLineNodeOrder = 1
        End Sub
        ''' <summary>
        ''' Builds the subtotal line in tbi and hands it back for the caller to save; it becomes the
        ''' parent for lines copied afterwards.
        ''' </summary>
        Public Function CreateSubtotalLine(sbi As DocumentBase, tbi As DocumentBase, subtotalLineName As String, dbs As DBScript) As DocumentItemBase
            Dim targetItem = CType(tbi.CreateItem(Nortavex.Business.Constants.Sales.Objects.SubtotalLine.Guid), DocumentItemBase)
            targetItem.DoNotRefreshTotals = True
            targetItem.Properties("SalesDocumentItem_SalesDocument_ID").ManagedValue = New ResolveID(tbi.UniqueId)
            ' The name is resolved against the source document sbi, not the target.
            subtotalLineName = sbi.ReplaceSQL(subtotalLineName, False, Nothing)
            targetItem.Properties("SalesDocumentItem_Name").ManagedValue = subtotalLineName
            targetItem.Properties("SalesDocumentItem_NodeOrder").ManagedValue = SubtotalLineNodeOrder
            ' Incremented after use, so the next subtotal line is ordered after this one.
            SubtotalLineNodeOrder += 1
            ' Later discount and line copies attach to this GUID until the next subtotal line
            ' replaces it.
            SubtotalLineGuid = targetItem.GUID
            Return targetItem
        End Function

        Public Sub CopyDocumentDiscountLines(sbi As DocumentBase, tbi As DocumentBase, dbs As DBScript)
            If String.IsNullOrEmpty(SubtotalLineGuid) Then Throw New InvalidOperationException("Subtotal line for the source document should be created in target document before document lines are copied")

            ' Selects only the lines of sbi whose business object is the document discount line
            ' type.
            Dim sql = "SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = " & sbi.ID &
                      " AND SalesDocumentItem_BOID = " & Nortavex.Business.Constants.Sales.Objects.DocumentDiscountLine.Id
            Dim t As Table = tbi.Portal.GetTableNoCacheUpdate(sql)
            ' No rows means nothing is copied; two or more rows cancel the conversion; exactly one
            ' row is copied.
            If t.RowCount > 0 Then
                If t.RowCount > 1 Then Throw New BusinessObjects.BW2CancelledException("CollectiveInvoice.MultipleDocumentDiscountLines", Nothing)
                ' Opened read-only and closed in the Finally block, even when copying throws.
                Dim sourceDiscountLine As BusinessItem = sbi.OpenItem(CLng(t.GetValue(0, 0)), BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                Try
                    Dim targetItem = tbi.CreateItem(Nortavex.Business.Constants.Sales.Objects.DocumentDiscountLine.Guid)
                    ' CopyFrom also brings over the source's GUID, so the links below are set
                    ' explicitly afterwards.
                    targetItem.CopyFrom(sourceDiscountLine)
                    'Cannot trust GUID, because GUIDs in source and target are identical, leading to the same translate IDs for different items in target
                    targetItem.Properties("SalesDocumentItem_SalesDocument_ID").ManagedValue = New ResolveID(tbi.UniqueId)
                    ' The parent is addressed by subtotal type and SubtotalLineGuid with ID 0, so
                    ' it resolves to the subtotal line created earlier for this source.
                    targetItem.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").ManagedValue = New ResolveID(New ItemUniqueId(0, Nortavex.Business.Constants.Sales.Objects.SubtotalLine.Id, SubtotalLineGuid))
                    targetItem.Properties("SalesDocumentItem_Source" + Conversion.SourceDocumentCode + "_SalesDocumentItem_ID").ManagedValue = sourceDiscountLine.ID
                    ' A source discount line that refers to an item (item ID not 0) becomes a
                    ' fixed discount with no item. The discount is the negated copied Amount, so
                    ' an Amount of -25 gives a Discount of 25; the percent is cleared and the
                    ' source name is kept.
                    If CLng(sourceDiscountLine.Properties("SalesDocumentItem2_Item01_Item_ID").Value) <> 0 Then
                        targetItem.Properties("SalesDocumentItem_Discount").ManagedValue = -CDec(targetItem.Properties("SalesDocumentItem_Amount").Value)
                        targetItem.Properties("SalesDocumentItem_DiscountPercent").ManagedValue = Nothing
                        targetItem.Properties("SalesDocumentItem2_Item01_Item_ID").ManagedValue = 0
                        targetItem.Properties("SalesDocumentItem_Name").ManagedValue = sourceDiscountLine.Properties("SalesDocumentItem_Name").Value
                    End If
                    ' Only queued into dbs; nothing reaches the database until the script runs.
                    targetItem.SaveAndCloseToDBScript(dbs)
                Finally
                    sourceDiscountLine?.Close()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Only fills in a missing parent, so a target line that already has a parent keeps it; the
        ''' parent is set through Value rather than ManagedValue.
        ''' </summary>
        Public Sub SetParentSubtotalLine(tbi As DocumentBase, sbi As DocumentBase, sourceLine As BusinessItem, targetLine As BusinessItem)
            If String.IsNullOrEmpty(SubtotalLineGuid) Then Throw New InvalidOperationException("Subtotal line for the source document should be created in target document before " +
                                                                                           "document lines are copied")
            If targetLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value Is Nothing Then
                targetLine.Properties("SalesDocumentItem_Parent_SalesDocumentItem_ID").Value = New ResolveID(New ItemUniqueId(0, Nortavex.Business.Constants.Sales.Objects.SubtotalLine.Id, SubtotalLineGuid))
            End If
        End Sub

        ''' <summary>
        ''' Setting subtotal line parent to all lines in the specified table.
        ''' </summary>
        Public Sub SetParentSubtotalLine(t As Table, iti As Portal.ItemTranslatorInfo)
            If String.IsNullOrEmpty(SubtotalLineGuid) Then Throw New InvalidOperationException("Subtotal line for the source document should be created in target document before " +
                                                                                           "document lines are copied")
            ' Any row whose parent is -1 will translate to the current subtotal line.
            iti.AddTranslateIDToGuid(-1, SubtotalLineGuid)
            For i = 0 To t.RowCount - 1
                ' A parent of 0 means top level; those rows are moved under the subtotal line, and
                ' rows with a real parent are left as they are.
                If CLng(t.GetValue(i, "SalesDocumentItem_Parent_SalesDocumentItem_ID")) = 0 Then
                    t.SetValue(i, "SalesDocumentItem_Parent_SalesDocumentItem_ID", -1)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Pairs with the table overload of SetParentSubtotalLine. Call it after those rows are
        ''' processed, so that -1 no longer points at this subtotal line when the next source is
        ''' handled.
        ''' </summary>
        Public Sub CleanupSubtotalLineMapping(iti As Portal.ItemTranslatorInfo)
            'Need to remove translate id to guid for subtotal, otherwise it remains mapped and cause unspecified translate ID leading to an error
            iti.AddTranslateIDToGuid(-1, String.Empty)
        End Sub
    End Class
End Namespace
