' Defines a debtor document variant with looser defaults and checks. It skips the account-related
' default values, takes its numbers from the revenue number series, and turns off both the
' financial-account currency check and the bank-account security check of the base class.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Accounts.Common.Requests
Imports Nortavex.BusinessSuite.Sales
Imports Nortavex.Accounts.Search.Framework
Imports Nortavex.BusinessSuite.Purchases
Imports Nortavex.BusinessSuite.Documents
Imports Nortavex.Controls

Namespace Financials.Debtors

	Public Class PaymentReduction
		Inherits OblaTec.BusinessSuite.Financials.Debtors.DebtorDocumentBase

		''' <summary>
		''' Left empty on purpose, so none of the base account-related defaults are applied.
		''' </summary>
		Protected Overrides Sub SetDefaultValuesAccountRelated()
		End Sub

		Protected Overrides Sub SetAutoNumberFilter()
			MyBase.SetAutoNumberFilter()
			properties("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Revenue"
		End Sub

		Protected Overrides Function CheckFinancialAccountCurrencyIsValid() As Boolean
			'We do not want to check if the selected financial account has the same currency as this document
			Return True
		End Function

		Protected Overrides Function IsBankAccountSecurityCheckRequired() As Boolean
			Return False
		End Function

	End Class

End Namespace
