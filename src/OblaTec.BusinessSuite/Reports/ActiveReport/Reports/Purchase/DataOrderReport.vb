' Order report binder that reuses all the runtime tax, total and WBS handling of its base and only
' supplies "PurchaseOrder" as its company text code.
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
	Public Class DataOrderReport
		Inherits DataDocumentAndDocumentItemBaseReport

        Public Overrides ReadOnly Property CompanyTextCode As String
            Get
                Return "PurchaseOrder"
            End Get
        End Property

	End Class
End Namespace
