' Splits the selected sales document IDs into groups that can share one collective invoice. One
' query ranks the documents by seven grouping fields and returns them by rank, then by number. The
' rows are then walked in that order, and every change of rank starts a new group whose target
' account comes from the row that opened it.
Imports OblaTec.BW2Browser
Imports Nortavex.Diagnostics.Extensions

Namespace Sales.Documents
    Public Class DeliveryNoteCollectiveInvoiceGrouping
        Implements ICollectiveSalesDocumentGrouping
        Protected Shared ts As New TraceSource("Business.Logistics")

        Public Function GroupSalesDocument(salesDocumentIds() As Long) As IEnumerable(Of CollectiveSalesDocumentData) Implements ICollectiveSalesDocumentGrouping.GroupSalesDocument
            'First, query documents ordered on grouping critera.
            Dim groupingFields() As String = {"SalesDocument_Account_ID", "SalesDocument_AddressInvoiceTo_Account_ID", "SalesDocument_FinancialAccount_ID",
                   "SalesDocument_BankAccount_ID", "SalesDocument_PaymentCondition_ID", "SalesDocument_Language_Dimension_ID", "SalesDocument_Currency_ID"}
            ' RANK gives equal values to rows that match in all seven fields, and the next
            ' distinct combination skips ahead; ranks 1, 1, 3 give two groups. LineCount is
            ' counted per document with a correlated subquery.
            Dim sql = "WITH tRankedDeliveryNotes AS (SELECT SalesDocument_ID, SalesDocument_Number, RANK() OVER (ORDER BY " +
                       String.Join(", ", groupingFields) + ") AS r, (SELECT COUNT(*) FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID = SalesDocument_ID) AS LineCount," +
                       String.Join(", ", groupingFields) + " FROM terpSalesDocuments WHERE SalesDocument_ID IN (" +
                       String.Join(", ", salesDocumentIds) + ")) SELECT * FROM tRankedDeliveryNotes ORDER BY r ASC, SalesDocument_Number ASC"
            Dim t = Portal.CurrentInstance.GetTableNoCacheUpdate(sql)

            Dim collection As New List(Of CollectiveSalesDocumentData)
            'now iterate through the table to get the groups and source documents for it
            Dim curRank As Integer = 0
            For i = 0 To t.RowCount - 1
                Dim rank = CInt(t.GetValue(i, "r"))
                If rank <> curRank Then 'new group
                    ' The explanation is logged only when the switch level is exactly Information
                    ' and there is a previous row to compare with.
                    If ts.Switch.Level = SourceLevels.Information AndAlso i > 0 Then
                        For Each gr In groupingFields
                            ' Only the first grouping field that differs is logged, in the order
                            ' of groupingFields.
                            If Not Object.Equals(t.GetValue(i, gr), t.GetValue(i - 1, gr)) Then
                                ts.Information0($"Creating a new group after processing {i} delivery notes." +
                                               $" Change is triggered by different values of [{gr}] in delivery notes" +
                                               $" {t.GetValue(i, "SalesDocument_Number")} ({t.GetValue(i, gr)})" +
                                               $" and {t.GetValue(i - 1, "SalesDocument_Number")} ({t.GetValue(i - 1, gr)})")
                                Exit For
                            End If
                        Next
                    End If
                    ' The target account is the account of the group's first row; since account ID
                    ' is a grouping field, every row in the group has the same one.
                    collection.Add(New CollectiveSalesDocumentData(CLng(t.GetValue(i, "SalesDocument_Account_ID"))))
                    curRank = rank
                End If
                ' Each row is added to the most recently opened group.
                collection.Last.AddSalesDocument(CLng(t.GetValue(i, "SalesDocument_ID")),
                                                CInt(t.GetValue(i, "SalesDocument_Number")),
                                                CInt(t.GetValue(i, "LineCount")))
            Next
            Return collection
        End Function
    End Class

End Namespace
