' Invoice report that, when the business item is an Invoice with a non-zero payment-part report
' ID, appends only that report. In every other case it returns the base InvoiceReport's appended
' reports.
Imports OblaTec.BusinessSuite.Sales.Documents
Imports System
Imports System.Collections.Generic
Imports Nortavex.BW2Global
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Sales
  ''' <summary>
  ''' InvoiceAppendPaymentPartReports appends to the invoice a report with a payment part
  ''' </summary>
  Public Class InvoiceAppendPaymentPartReport
    Inherits InvoiceReport

    Public Sub New(R As ReportEngine)
      MyBase.New(R)
    End Sub

    Public Overrides ReadOnly Property AppendReportIds As IEnumerable(Of Int64)
      Get
        Dim invoiceItem = TryCast(ReportEngine.BusinessItem, Invoice)
        If invoiceItem IsNot Nothing Then
          Dim reportId = invoiceItem.GetPaymentPartReportId()

          If Not reportId = 0 Then
            Return New Int64() {reportId}
          End If
        End If

        Return MyBase.AppendReportIds
      End Get
    End Property
  End Class
End Namespace
