' Copies the purchase document lines selected in the TreeGrid1 grid into the parent document as
' new items. Only the product, product variant and quantity are carried over. All new items and
' their node-order updates go into one DBScript, which is written in a single transaction. When
' exactly one line was copied, the new item is opened afterwards.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Purchase.Documents
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.Financials

Namespace Purchase.Documents
Public Class AddDocumentItems
    Inherits BusinessSuite.SalesPurchaseBase.Documents.AddDocumentItems_Base

    Public Sub New()
        MyBase.new()
    End Sub

    Protected Overrides Sub SaveDocumentItems()
        Dim LineIDs() As Long
        ' GetSelectedIDs returns the selected row IDs. If none are selected, the method ends
        ' before any database access.
        Dim IDs() As Long = CType(Host.Control("TreeGrid1"), OblaTec.BW2Browser.Controls.TreeGrid).GetSelectedIDs(LineIDs)

        If IDs.Length = 0 Then Exit Sub

        Dim DocumentID As Long = CType(Me.FindParentPropertyValue("PurchaseDocument_ID"), Long)
        Dim strIDs As String = TextConverter.Join(IDs, ",")
        Dim Source_Table As Table = Nothing

        ' The selected IDs are joined with commas into an IN list, so one query loads all the
        ' source lines.
        Source_Table = GetTable("SELECT * FROM terpPurchaseDocumentsItems WHERE PurchaseDocumentItem_ID IN (" & strIDs & ")")

        If Source_Table.RowCount > 0 Then
            Using DestinationDBS As Database.DBScript = Portal.CreateDBScript
            DestinationDBS.AddBeginTransaction()
            DestinationDBS.AddCommitAllTransactionsOnExecute()
            Dim GUID As String = ""
            For RowNr As Integer = 0 To Source_Table.RowCount - 1
                ' Each new item is created by the parent DocumentBase, so it belongs to that
                ' document. Fields that are not copied below keep whatever CreateDocumentItem
                ' gives them.
                Dim Item As BusinessObjects.BusinessItem = DirectCast(Me.Parent, DocumentBase).CreateDocumentItem
                GUID = Item.GUID
                Item.Properties("PurchaseDocumentItem_Product_ID").Value = Source_Table.GetValue(RowNr, "PurchaseDocumentItem_Product_ID")
                Item.Properties("PurchaseDocumentItem_ProductVariant_ID").Value = Source_Table.GetValue(RowNr, "PurchaseDocumentItem_ProductVariant_ID")
                Item.Properties("PurchaseDocumentItem_Quantity").Value = Source_Table.GetValue(RowNr, "PurchaseDocumentItem_Quantity")
                Item.SaveAndCloseToDBScript(DestinationDBS)
                ' The item has no ID until the script runs, so its row is addressed by a resolver
                ' string built from its GUID. This statement copies the item's number into its
                ' node order.
                DestinationDBS.AddSQL("UPDATE terpPurchaseDocumentsItems SET PurchaseDocumentItem_NodeOrder=PurchaseDocumentItem_Number WHERE PurchaseDocumentItem_ID=" & ResolveID.GetResolverString(DestinationDBS, Item.GUID))
            Next
            Try
                ' A failed Execute is logged and raised again.
                DestinationDBS.Execute()
            Catch ex As Exception
                Me.Portal.Trace.Log(ex, Me)
                Throw
            End Try
            End Using

            ' GUID holds only the last created item, so it is opened only when a single line was
            ' copied.
            If Source_Table.RowCount = 1 Then
                Me.Parent.OpenItem(GUID).Show()
            End If
        End If

    End Sub

End Class
End Namespace
