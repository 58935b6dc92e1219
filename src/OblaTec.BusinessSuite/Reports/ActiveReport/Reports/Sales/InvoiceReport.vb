Imports OblaTec.BusinessSuite.Reports.ActiveReport

Namespace Reports.ActiveReport.Reports.Sales
''' <summary>
''' Invoice layout; all behaviour comes from DocumentAndDocumentItemBaseReport.
''' </summary>
Public Class InvoiceReport
  Inherits DocumentAndDocumentItemBaseReport

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub
End Class
End Namespace
