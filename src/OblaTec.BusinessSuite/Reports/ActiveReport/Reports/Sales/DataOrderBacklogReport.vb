' Uses DataDocumentAndDocumentItemBaseReport unchanged, adding only an empty parameterless
' constructor.
Imports OblaTec.BusinessSuite.Reports.ActiveReport

Namespace Reports.ActiveReport.Reports.Sales
Public Class DataOrderBacklogReport
  Inherits DataDocumentAndDocumentItemBaseReport

  Public Sub New()

  End Sub
End Class
End Namespace
