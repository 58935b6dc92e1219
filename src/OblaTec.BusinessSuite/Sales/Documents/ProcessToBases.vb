' Runs a "process to" action from a document form. It gathers the checked lines and any edited
' quantities from the item grid, hands them to a conversion built by an overridable factory, and
' opens the resulting document. When the source is an offer, option lines in the new document
' become regular lines and the document totals are recomputed afterwards. ProcessTo_CreditNote
' only swaps the factory to the invoice-to-credit-note conversion.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Sales.Documents

    Public Class ProcessTo_Base
        Inherits BusinessSuite.SalesPurchaseBase.Documents.ProcessTo_Base
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Factory hook: subclasses return a specialised conversion while ProcessTo stays the same.
        ''' </summary>
        Protected Overridable Function GetConversion(aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String) As SalesDocumentConversion
            Return New Sales.Documents.SalesDocumentConversion(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
        End Function

        Protected Overrides Sub ProcessTo(documentGuid As String)
            Dim conversion = GetConversion(Properties("Runtime_Source_BusinessObject_Guid").Value, documentGuid)

            ' Only the single source item of this form is converted.
            Dim SourceDocumentsIDs() As Int64 = {Properties("Runtime_Source_Item_ID").Value}
            Dim SaleLineItems As List(Of Int64) = New List(Of Int64)
            Dim TGDocumentItems As TreeGrid = Host.Control("TG" & Prefix & "DocumentItems")
            'Selected Lines
            Dim sCheckedItems As New System.Text.StringBuilder
            For i As Integer = 0 To TGDocumentItems.InnerTable.RowCount - 1
                ' A line counts as selected only when its checked column is non-null and equals 2;
                ' all other lines are left out of SaleLineItems.
                If Not TGDocumentItems.InnerTable.GetValue(i, Prefix & "DocumentItem_Checked") Is DBNull.Value AndAlso TGDocumentItems.InnerTable.GetValue(i, Prefix & "DocumentItem_Checked") = 2 Then
                    SaleLineItems.Add(TGDocumentItems.InnerTable.GetValue(i, TGDocumentItems.IDColumn))
                End If
            Next

            Dim quantityCorrections As Dictionary(Of Long, Decimal) = New Dictionary(Of Long, Decimal)

            For Each pair As KeyValuePair(Of String, Object) In m_htModifiedData
                Dim key As String = pair.Key

                ' Modified-data keys are read as "<itemId>.<field>": the text before the first dot
                ' becomes the item ID, so "123.SalesDocumentItem_Quantity" maps item 123 to the
                ' edited value.
                If key.Contains("DocumentItem_Quantity") Then
                    Dim itmId As Long = key.Substring(0, key.IndexOf("."c))
                    quantityCorrections.Add(itmId, pair.Value)
                End If

            Next

            Dim newDocumentGuid = conversion.ConvertDocuments(SourceDocumentsIDs, SaleLineItems, quantityCorrections)

            ' ConvertDocuments returns the GUID of the new document, which is resolved to its ID
            ' for the option conversion.
            If conversion.SourceDocumentCode = "Offer" Then ConvertOptionItems(Portal.GetItemIDbyGUID(newDocumentGuid))

            OnAfterProcessTo(newDocumentGuid)
        End Sub

        Protected Overridable Sub OnAfterProcessTo(targetDocumentGuid As String)
            Portal.OpenItem(targetDocumentGuid).Show()
        End Sub

        Private Sub ConvertOptionItems(targetDocumentId As Long)
            ' Prefix is spliced into table and column names, so with Prefix "Sales" the query
            ' reads terpSalesDocumentsItems and SalesDocumentItem_SalesDocument_ID.
            Dim SQL As String = "SELECT " & Prefix & "DocumentItem_ID FROM terp" & Prefix & "DocumentsItems WHERE "
            SQL &= Prefix & "DocumentItem_" & Prefix & "Document_ID=" & targetDocumentId
            SQL &= " AND " & Prefix & "DocumentItem_IsOption = 1 "
            SQL &= " AND " & Prefix & "DocumentItem_BOID = " & Portal.GetItemIDbyGUID("2302b62e-6a2e-4d5c-b2de-599054c823e8")

            Dim lastLineItemsIDTable As Table = Portal.GetTableNoCacheUpdate(SQL)
            If lastLineItemsIDTable Is Nothing OrElse lastLineItemsIDTable.RowCount <= 0 Then Exit Sub
            For i As Int32 = 0 To lastLineItemsIDTable.RowCount - 1
                Dim lineItemsID As Int64 = lastLineItemsIDTable.GetValue(i, 0)
                ' Each option line is opened, unflagged, re-priced with UpdateAmount and saved on
                ' its own; the document totals are refreshed only once, after the loop.
                Dim soProductLine As BusinessSuite.SalesPurchaseBase.Documents.Items.ProductBase = CType(Portal.OpenItem(lineItemsID), BusinessSuite.SalesPurchaseBase.Documents.Items.ProductBase)
                soProductLine.Properties(Prefix & "DocumentItem_IsOption").ManagedValue = False
                soProductLine.UpdateAmount()
                soProductLine.SaveAndClose()
            Next

            ' RefreshAmounts adds its statements to the script inside a transaction that is
            ' committed when Execute runs.
            Using dbs As DBScript = Portal.CreateDBScript
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                BusinessSuite.SalesPurchaseBase.Documents.DocumentBase.RefreshAmounts(dbs, "Sales", targetDocumentId)
                dbs.Execute()
            End Using
        End Sub
    End Class

    Public Class ProcessTo_CreditNote
        Inherits ProcessTo_Base

        Public Sub New()
        End Sub

        Protected Overrides Function GetConversion(aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String) As SalesDocumentConversion
            Return New Sales.Documents.InvoiceToCreditNoteConversion(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
        End Function

    End Class
End Namespace
