' Supplies the debtor-side details to DataOpenItemsBaseReport, in the same shape as the creditor
' report but with sales-document columns. The group mapping differs in wording: a business object
' in the debtor negative-balance group counts as a debit balance, and one in the positive-balance
' group counts as a credit balance.
Imports Nortavex.Business.Constants

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataOpenDebtorItemsReport
        Inherits DataOpenItemsBaseReport
        ''' <summary>
        ''' In each of the three pairs, the credit column comes first and the debit column second.
        ''' </summary>
        Private ReadOnly debitCreditRuntimeFields As String(,)

        Sub New()
            Me.debitCreditRuntimeFields = New String(,) {
                {"Runtime_SalesDocument_Credit", "Runtime_SalesDocument_Debit"},
                {"Runtime_SalesDocument_CreditCC", "Runtime_SalesDocument_DebitCC"},
                {"Runtime_SalesDocument_Haben", "Runtime_SalesDocument_Soll"}}
        End Sub

        Protected Overrides ReadOnly Property DebitCreditRuntimeFieldPairs() As String(,)
            Get
                Return Me.debitCreditRuntimeFields
            End Get
        End Property

        Protected Overrides ReadOnly Property AccountingSideField() As String
            Get
                Return "Runtime_SalesDocument_AccountingSide"
            End Get
        End Property

        ''' <summary>
        ''' Returns the three totals of the row in the fixed order AmountTotal, AmountTotalCC,
        ''' AmountTotalBC.
        ''' </summary>
        Protected Overrides Function GetAmounts(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Decimal()
            Return {
                CDec(tbDetails.GetValue(index, "SalesDocument_AmountTotal")),
                CDec(tbDetails.GetValue(index, "SalesDocument_AmountTotalCC")),
                CDec(tbDetails.GetValue(index, "SalesDocument_AmountTotalBC"))
            }
        End Function

        ''' <summary>
        ''' Rows whose edit status equals Deleted are flagged for inversion by the base class.
        ''' </summary>
        Protected Overrides Function ShouldInvertAmounts(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Boolean
            Return CLng(tbDetails.GetValue(index, "SalesDocument_Edit_Status_Dimension_ID")) = SalesPurchaseBase.DocumentEditStatus.ID.Deleted
        End Function


        Protected Overrides Function IsDebitBalance(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Boolean
            ' Looks up the business object by the row's BOID; the result depends only on group
            ' membership, not on the amount's sign.
            Dim info = Me.ReportEngine.Portal.ConfigurationInfo.BusinessObjectInfos.Item(CLng(tbDetails.GetValue(index, "SalesDocument_BOID")))
            Return info.IsInGroup(Nortavex.Business.Constants.Sales.Groups.DebtorNegativeBalance.ID)
        End Function

        Protected Overrides Function IsCreditBalance(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Boolean
            ' Membership in the debtor positive-balance group marks the row as a credit balance.
            Dim info = Me.ReportEngine.Portal.ConfigurationInfo.BusinessObjectInfos.Item(CLng(tbDetails.GetValue(index, "SalesDocument_BOID")))
            Return info.IsInGroup(Nortavex.Business.Constants.Sales.Groups.DebtorPositiveBalance.ID)
        End Function
    End Class

End Namespace
