' Binder for the purchase document template report; it declares no members, so all its behaviour
' comes from DataDocumentTemplateBaseReport.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports OblaTec.BW2Global.Data
Imports OblaTec.BW2Browser.DataSource
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BusinessSuite.Activities
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Reports.ActiveReport.Reports.Purchase

    Public Class DataTemplatePurchaseDocuments
        Inherits DataDocumentTemplateBaseReport


    End Class
End Namespace
