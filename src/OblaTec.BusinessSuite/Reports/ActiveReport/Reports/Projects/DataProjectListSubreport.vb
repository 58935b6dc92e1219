' Data binder for the project list subreport, with DataBinder behaviour unchanged.
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports.Base
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Projects
Public Class DataProjectListSubreport
    Inherits DataBinder


End Class
End Namespace
