' Inherits all data loading from DataDocumentAndDocumentItemBaseReport and only overrides
' CompanyTextCode to return "SalesQuote".
Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales
Public Class DataOfferReport
  Inherits DataDocumentAndDocumentItemBaseReport

  Public Sub New()

  End Sub
  Public Overrides ReadOnly Property CompanyTextCode() As String
    Get
      Return "SalesQuote"
    End Get
  End Property

End Class
End Namespace
