' Uses DataDocumentTemplateBaseReport unchanged, adding only an empty parameterless constructor.
Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales
Public Class DataTemplateSalesDocuments
  Inherits DataDocumentTemplateBaseReport

  Public Sub New()

  End Sub
End Class
End Namespace
