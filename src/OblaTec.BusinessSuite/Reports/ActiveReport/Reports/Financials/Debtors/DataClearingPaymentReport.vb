' Fills a runtime column of the clearing payment detail with the numbers of the debtor's sales
' documents. OnAfterAddDataFields registers the field, and OnAfterGetData ensures the column
' exists and walks the detail rows in blocks of 100. AddInvoiceNumbers runs one query per block
' and writes the numbers back row by row.
Namespace Reports.ActiveReport.Reports.Financials.Debtors

    Public Class DataClearingPaymentReport
        Inherits DataBinder

        Protected Overrides Sub OnAfterAddDataFields()
            MyBase.OnAfterAddDataFields()
            ' Registering the field makes Runtime_InvoiceNumbers available to the detail layout;
            ' the column itself is created after the data is loaded.
            AddDataField(DataBinder.SQLType.Detail, "Runtime_InvoiceNumbers", "", Nothing)
        End Sub

        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()

            If TableDetail.Columns.Exists("Runtime_InvoiceNumbers") = False Then
                TableDetail.Columns.Add("Runtime_InvoiceNumbers", BW2Global.DataTypeEnum.tString)
            End If

            If TableDetail IsNot Nothing AndAlso TableDetail.RowCount > 0 Then
                ' Blocks keep the IN list of each query short; the starting rows are 0, 100, 200
                ' and so on.
                For j As Integer = 0 To TableDetail.RowCount - 1 Step 100
                    AddInvoiceNumbers(j, 100)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Adds the invoice numbers of the DEBITOR invoices.
        ''' </summary>
        ''' <param name="FromRowIndex">Starting row index</param>
        ''' <param name="MaxRows">Rows delta after starting row index</param>
        ''' <remarks></remarks>
        Private Sub AddInvoiceNumbers(ByVal FromRowIndex As Integer, ByVal MaxRows As Integer)
            ' Builds a comma-separated list of quoted GUIDs, doubling any single quote so each
            ' value stays a valid SQL string literal.
            Dim sDebtorGuids As String = ""
            For i As Integer = FromRowIndex To FromRowIndex + MaxRows
                If i >= TableDetail.RowCount Then Exit For
                If sDebtorGuids <> "" Then sDebtorGuids &= ","
                sDebtorGuids &= "'" & Replace(CType(TableDetail.GetValue(i, "SalesDocument_DebtorRelationGuid"), String), "'", "''") & "'"
            Next
            'Find the INVOICE belonging to the Debtor data
            Dim sSQL As String = "SELECT SalesDocument_Number, SalesDocument_DebtorRelationGuid" & _
                " FROM terpSalesDocuments" & _
                " WHERE SalesDocument_DebtorRelationGuid IN (" & sDebtorGuids & ") "
            'Only find Invoices. If there are also credit notes then there's a problem.
            sSQL &= " AND SalesDocument_BOID IN (" & Me.ReportEngine.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Item("66290d02-35d2-44c4-b41b-4be250008eb1").MembersID & ")"

            ' The BOID filter uses the member IDs of a business object group looked up by its
            ' GUID. ReplaceSQL then processes the statement before it is executed.
            sSQL = ReplaceSQL(sSQL, Nothing, False)
            Dim tbDebtorInvoices As BW2Browser.Tools.Table = Me.ReportEngine.Portal.GetTable(sSQL)
            ' If the query returns no rows, the rows of this block are left unchanged.
            If tbDebtorInvoices IsNot Nothing AndAlso tbDebtorInvoices.RowCount > 0 Then
                For j As Integer = FromRowIndex To FromRowIndex + MaxRows
                    If j >= TableDetail.RowCount Then Exit For

                    Dim InvoiceNumbers As String = ""
                    'Easy way. Only one invoice.
                    If tbDebtorInvoices.RowCount = 1 AndAlso String.Equals(CType(tbDebtorInvoices.GetValue(0, "SalesDocument_DebtorRelationGuid"), String), CType(TableDetail.GetValue(j, "SalesDocument_DebtorRelationGuid"), String), StringComparison.OrdinalIgnoreCase) Then
                        InvoiceNumbers = CType(tbDebtorInvoices.GetValue(0, "SalesDocument_Number"), String)
                    Else    'Difficult way. Multiple SalesDocuments setted.
                        Try
                            'Find the previous data set and append to it
                            tbDebtorInvoices.Filters.Add(tbDebtorInvoices.Columns.Column("SalesDocument_DebtorRelationGuid").Index, BW2Browser.Tools.FilterOperator.Equal, CType(TableDetail.GetValue(j, "SalesDocument_DebtorRelationGuid"), String), False, False)
                            tbDebtorInvoices.Filters.Filter()
                            If tbDebtorInvoices.RowCount > 0 Then
                                For k As Integer = 0 To tbDebtorInvoices.RowCount - 1
                                    If InvoiceNumbers <> "" Then InvoiceNumbers &= ";"
                                    InvoiceNumbers &= CType(tbDebtorInvoices.GetValue(k, "SalesDocument_Number"), String)
                                Next
                            End If
                        Finally
                            ' Clearing the filter in Finally restores the full result table for
                            ' the next row, even if filtering throws.
                            tbDebtorInvoices.Filters.Clear()
                            tbDebtorInvoices.Filters.Filter()
                        End Try
                    End If

                    ' Every row of the block is written, so a row without matches gets an empty
                    ' string.
                    TableDetail.SetValue(j, "Runtime_InvoiceNumbers", InvoiceNumbers)
                Next
            End If
        End Sub

    End Class

End Namespace
