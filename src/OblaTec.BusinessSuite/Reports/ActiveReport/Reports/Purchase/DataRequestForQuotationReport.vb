' Request-for-quotation report binder that inherits all the tax, total and WBS preparation of its
' base and only returns "RequestForQuotation" as its company text code.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports OblaTec.BW2Global.Data
Imports OblaTec.BW2Browser.DataSource
Imports System.ComponentModel
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.Extensions
Imports OblaTec.BusinessSuite.Activities
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents

Namespace Reports.ActiveReport.Reports.Purchase
	Public Class DataRequestForQuotationReport
		Inherits DataDocumentAndDocumentItemBaseReport

        Public Overrides ReadOnly Property CompanyTextCode As String
            Get
                Return "RequestForQuotation"
            End Get
        End Property


	End Class
End Namespace
