' Project info data binder that uses DataProjectBaseReport's behaviour unchanged.
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports.Base
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Projects
Public Class DataProjectInfoReport
    Inherits DataProjectBaseReport


End Class
End Namespace
