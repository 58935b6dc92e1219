' Renders through DocumentAndDocumentItemBaseReport unchanged, only passing the ReportEngine to
' the base constructor.
Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales
Public Class OrderReport
  Inherits DocumentAndDocumentItemBaseReport

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub
End Class
End Namespace
