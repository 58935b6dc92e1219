' Inherits all data loading from DataDocumentAndDocumentItemBaseReport and only overrides
' CompanyTextCode to return "SalesOrder".
Imports OblaTec.BusinessSuite.Reports.ActiveReport

Namespace Reports.ActiveReport.Reports.Sales
Public Class DataOrderReport
  Inherits DataDocumentAndDocumentItemBaseReport

  Public Sub New()

  End Sub
  Public Overrides ReadOnly Property CompanyTextCode() As String
    Get
      Return "SalesOrder"
    End Get
  End Property
End Class
End Namespace
