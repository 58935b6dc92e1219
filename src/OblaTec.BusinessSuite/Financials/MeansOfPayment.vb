' Keeps a means of payment's company in step with its personnel and locks key fields once the
' record has been saved.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials
	''' <summary>BusinessItem Means Of Payment</summary>

	Public Class MeansOfPayment
		Inherits BusinessSuiteBase

		''' <summary>
		''' Choosing personnel copies that person's company from the cache, and clearing the
		''' personnel resets the company to 0.
		''' </summary>
		Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)
			Select Case sender.Name
				Case "MeansOfPayment_Personnel_ID"
					Dim aCompanyId As Long = 0
					If CLng(sender.Value) <> 0 Then
						aCompanyId = Me.Portal.Cache.GetItemID(CLng(sender.Value), "[{Personnel_Company_ID}]")
					End If
					Me.Properties("MeansOfPayment_Company_ID").Value = aCompanyId
			End Select
		End Sub

		''' <summary>
		''' Once saved (ID non-zero) and still editable, these five fields become read-only, while
		''' new records stay editable.
		''' </summary>
		Protected Overrides Sub SetReadOnly()
			MyBase.SetReadOnly()
			If (Not Me.ReadOnly) AndAlso (Me.ID <> 0) Then
				Me.Properties("MeansOfPayment_Company_ID").ReadOnly = True
				Me.Properties("MeansOfPayment_FinancialAccount_ID").ReadOnly = True
				Me.Properties("MeansOfPayment_Currency_ID").ReadOnly = True
				Me.Properties("MeansOfPayment_Personnel_ID").ReadOnly = True
				Me.Properties("MeansOfPayment_Reimbursable").ReadOnly = True
			End If
		End Sub

	End Class

End Namespace
