' Inherits all data loading from DataDocumentAndDocumentItemBaseReport and only overrides
' CompanyTextCode to return "SalesInvoice".
Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales
Public Class DataInvoiceReport
  Inherits DataDocumentAndDocumentItemBaseReport

  Public Sub New()

  End Sub
  Public Overrides ReadOnly Property CompanyTextCode() As String
    Get
      Return "SalesInvoice"
    End Get
  End Property

End Class
End Namespace
