' Supplies the creditor-side details to the shared open-items data logic in
' DataOpenItemsBaseReport. It says which purchase-document columns hold the amounts, which runtime
' columns receive the credit and debit values, and how a row's business object decides its side.
' The base class calls these overrides with a row index into the detail table.
Imports Nortavex.Business.Constants

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataOpenCreditorItemsReport
        Inherits DataOpenItemsBaseReport

        ''' <summary>
        ''' Each row pairs a credit runtime column (first) with its debit counterpart (second).
        ''' There are three pairs, the same count as the amounts GetAmounts returns.
        ''' </summary>
        Private ReadOnly debitCreditRuntimeFields As String(,)

        Sub New()
            Me.debitCreditRuntimeFields = New String(,) {
                {"Runtime_PurchaseDocument_Credit", "Runtime_PurchaseDocument_Debit"},
                {"Runtime_PurchaseDocument_CreditCC", "Runtime_PurchaseDocument_DebitCC"},
                {"Runtime_PurchaseDocument_Haben", "Runtime_PurchaseDocument_Soll"}}
        End Sub

        Protected Overrides ReadOnly Property DebitCreditRuntimeFieldPairs() As String(,)
            Get
                Return Me.debitCreditRuntimeFields
            End Get
        End Property

        Protected Overrides ReadOnly Property AccountingSideField() As String
            Get
                Return "Runtime_PurchaseDocument_AccountingSide"
            End Get
        End Property

        ''' <summary>
        ''' Reads the three totals of the row at index in the fixed order AmountTotal,
        ''' AmountTotalCC, AmountTotalBC; each value must be convertible with CDec.
        ''' </summary>
        Protected Overrides Function GetAmounts(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Decimal()
            Return {
                CDec(tbDetails.GetValue(index, "PurchaseDocument_AmountTotal")),
                CDec(tbDetails.GetValue(index, "PurchaseDocument_AmountTotalCC")),
                CDec(tbDetails.GetValue(index, "PurchaseDocument_AmountTotalBC"))
            }
        End Function

        ''' <summary>
        ''' True only when the row's edit status dimension equals the Deleted status constant.
        ''' </summary>
        Protected Overrides Function ShouldInvertAmounts(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Boolean
            Return CLng(tbDetails.GetValue(index, "PurchaseDocument_Edit_Status_Dimension_ID")) = SalesPurchaseBase.DocumentEditStatus.ID.Deleted
        End Function

        Protected Overrides Function IsCreditBalance(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Boolean
            ' Resolves the row's business object by its BOID. Membership in the creditor
            ' negative-balance group makes the row a credit balance.
            Dim info = Me.ReportEngine.Portal.ConfigurationInfo.BusinessObjectInfos.Item(CLng(tbDetails.GetValue(index, "PurchaseDocument_BOID")))
            Return info.IsInGroup(Nortavex.Business.Constants.Purchase.Groups.CreditorNegativeBalance.ID)
        End Function

        Protected Overrides Function IsDebitBalance(ByVal tbDetails As BW2Browser.Tools.Table, ByVal index As Integer) As Boolean
            ' Membership in the creditor positive-balance group makes the row a debit balance; the
            ' amount's sign plays no part.
            Dim info = Me.ReportEngine.Portal.ConfigurationInfo.BusinessObjectInfos.Item(CLng(tbDetails.GetValue(index, "PurchaseDocument_BOID")))
            Return info.IsInGroup(Nortavex.Business.Constants.Purchase.Groups.CreditorPositiveBalance.ID)
        End Function
    End Class

End Namespace
