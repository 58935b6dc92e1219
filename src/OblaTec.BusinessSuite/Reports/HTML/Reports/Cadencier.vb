Imports Microsoft.VisualBasic
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Security
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Reports.HTML.Reports


End Namespace
