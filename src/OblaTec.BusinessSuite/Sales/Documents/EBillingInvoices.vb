' Requests fresh e-billing statuses for sales documents whose e-billing invoice is in one of five
' listed statuses. A row context menu on the search grid offers a single refresh item. Clicking it
' runs UpdateInvoiceStatuses, which groups those invoices by provider and company, gathers each
' group's sales document IDs and passes each batch to a service built by the factory from
' EBillServiceFactoryManager. A group without a provider, or a missing factory or service, throws
' and stops processing of the remaining groups.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Connectivity.eBilling

Namespace Sales.Documents
    <Obsolete("CR 41494")>
    Public Class EBillingInvoices
        Inherits BusinessSuiteBase

        Private m_EInvoices As TreeGrid
        ''' <summary>
        ''' Statuses are written as their byte numbers so they can be joined directly into the SQL
        ''' IN lists of both queries; Created, Sent, Signed, Returned and Delivered are the states
        ''' selected for refresh.
        ''' </summary>
        Private notFinalInvoiceStatuses As String() = {CByte(InvoiceStatus.Created).ToString(), CByte(InvoiceStatus.Sent).ToString(), CByte(InvoiceStatus.Signed).ToString(), CByte(InvoiceStatus.Returned).ToString(), CByte(InvoiceStatus.Delivered).ToString()}
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Menus.Add("UpdateInvoiceEBillingStatus", "UpdateEBillingInvoiceStatus", "refresh", "")
        End Sub
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            m_EInvoices = Host.Control("TreeGridSearchResult")
        End Sub
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "UpdateInvoiceEBillingStatus"
                    UpdateInvoiceStatuses()
            End Select
        End Sub
        Private Sub UpdateInvoiceStatuses()
            ' Grouping gives one row per distinct provider and company pair, because each
            ' e-billing service below is created for one company and one provider.
            Dim SQL As String = "SELECT Account_EBillProvider_Dimension_ID, SalesDocument_Company_ID FROM [terpEBillServiceInvoices] LEFT JOIN [terpSalesDocuments] on [SalesDocument_ID]=[EBillServiceInvoice_SalesDocument_ID] LEFT JOIN [terpAccounts] ON [Account_ID]=[SalesDocument_Account_ID] WHERE EBillServiceInvoice_Status IN (" + TextConverter.Join(notFinalInvoiceStatuses, ",") + ") GROUP BY Account_EBillProvider_Dimension_ID, SalesDocument_Company_ID"
            Dim table = Portal.GetTableNoCacheUpdate(SQL)
            For k As Integer = 0 To table.RowCount - 1
                Dim providerID As Long = CLng(table.GetValue(k, "Account_EBillProvider_Dimension_ID"))
                ' A provider ID of 0 means the account has no e-billing provider; the event is
                ' traced, and the exception ends the loop, so later groups are not refreshed.
                If providerID = 0 Then
                    EBillService.ts.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Account doesn't have EBilling service account")
                    Throw New BW2Exception("Account doesn't have EBilling service account")
                End If
                Dim companyid As Long = CLng(table.GetValue(k, "SalesDocument_Company_ID"))
                ' Repeats the status filter and adds the current pair, so each group's documents
                ' come back as one batch; provider 5 with company 2 adds
                ' [Account_EBillProvider_Dimension_ID]=5 AND [SalesDocument_Company_ID]=2.
                SQL = "SELECT SalesDocument_ID FROM [terpEBillServiceInvoices] LEFT JOIN [terpSalesDocuments] on [SalesDocument_ID]=[EBillServiceInvoice_SalesDocument_ID] LEFT JOIN [terpAccounts] ON [Account_ID]=[SalesDocument_Account_ID] WHERE [EBillServiceInvoice_Status] IN (" + TextConverter.Join(notFinalInvoiceStatuses, ",") + ") AND [Account_EBillProvider_Dimension_ID]=" & providerID & " AND [SalesDocument_Company_ID]=" & companyid
                Dim table2 = Portal.GetTableNoCacheUpdate(SQL)
                ' An upper bound of RowCount - 1 gives exactly RowCount elements; a query with no
                ' rows gives an empty array.
                Dim IDs(table2.RowCount - 1) As Long
                For i As Integer = 0 To table2.RowCount - 1
                    IDs(i) = CLng(table2.GetValue(i, "SalesDocument_ID"))
                Next
                UpdateAllEBillingInvoices(providerID, companyid, IDs)
            Next
        End Sub
        ''' <summary>
        ''' Receiver_ID is the provider dimension ID from the grouping query and is passed as the
        ''' second argument when the service is created.
        ''' </summary>
        Private Sub UpdateAllEBillingInvoices(ByVal Receiver_ID As Long, ByVal Company_ID As Long, ByVal InvoiceIDs As Long())
            Dim factory = EBillServiceFactoryManager.GetEBillServiceFactory()
            If factory IsNot Nothing Then
                Dim EbillService = factory.CreateEBillService(Company_ID, Receiver_ID)
                If EbillService IsNot Nothing Then
                    ' Starts the status request for the whole batch and returns; no result is read
                    ' back in this method.
                    EbillService.GetInvoiceStatusesAsync(InvoiceIDs)
                    Return
                Else
                    Throw New EBillerException("There is not correct EBilling service specified")
                End If
            Else
                Throw New EBillerException("Unable to create EBilling service")
            End If
        End Sub
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TreeGridSearchResult" AndAlso TypeOf e Is TreeGrid.OnShowContextMenu Then
                Dim Args As TreeGrid.OnShowContextMenu = CType(e, TreeGrid.OnShowContextMenu)
                ' Only plain data rows get the refresh item, although the refresh covers every
                ' invoice in the listed statuses, not only the clicked row.
                If Not Args.IsGroupedRow AndAlso Not Args.IsLink Then
                    Dim menu As New MenuBar
                    menu.Add(Menus("UpdateInvoiceEBillingStatus"))
                    CType(sender, TreeGrid).RowContextMenu = menu
                    e.Handled = True
                End If
                Args = Nothing
            End If
        End Sub
    End Class
End Namespace
