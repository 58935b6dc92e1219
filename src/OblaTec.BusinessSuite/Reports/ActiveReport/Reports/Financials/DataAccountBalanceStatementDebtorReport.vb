' Builds the SQL for a debtor account balance statement and classifies its detail rows. Rows with
' no linked sales document (BOID 0) are judged by the sign of their total, with the signs reversed
' compared to the creditor version. Other rows use the inherited debtor logic. Account and date
' placeholders are then filled into both queries.
Option Compare Text
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.ArchiveDocument
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.UI.Forms
Imports OblaTec.BusinessSuite.Reports.ReportUtilities
Imports OblaTec.BW2Browser

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataAccountBalanceStatementDebtorReport
        Inherits DataOpenDebtorItemsReport

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' A row without a sales document is credit when its total is negative, for example -80. A
        ''' total of 80 or 0 is not credit.
        ''' </summary>
        Protected Overrides Function IsCreditBalance(tbDetails As Table, index As Integer) As Boolean
            Dim Result As Boolean
            If CLng(tbDetails.GetValue(index, "SalesDocument_BOID")) = 0 Then
                Result = CDec(tbDetails.GetValue(index, "SalesDocument_AmountTotal")) < 0
            Else
                Result = MyBase.IsCreditBalance(tbDetails, index)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Only a positive total counts as debit here, so a zero-total row without a sales document
        ''' is neither debit nor credit.
        ''' </summary>
        Protected Overrides Function IsDebitBalance(tbDetails As Table, index As Integer) As Boolean
            Dim Result As Boolean
            If CLng(tbDetails.GetValue(index, "SalesDocument_BOID")) = 0 Then
                Result = CDec(tbDetails.GetValue(index, "SalesDocument_AmountTotal")) > 0
            Else
                Result = MyBase.IsDebitBalance(tbDetails, index)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Negative totals are inverted, just as in the creditor version. Here, however, that set
        ''' is the same as the credit rows rather than the debit rows.
        ''' </summary>
        Protected Overrides Function ShouldInvertAmounts(tbDetails As Table, index As Integer) As Boolean
            Dim Result As Boolean
            If CLng(tbDetails.GetValue(index, "SalesDocument_BOID")) = 0 Then
                Result = CDec(tbDetails.GetValue(index, "SalesDocument_AmountTotal")) < 0
            Else
                Result = MyBase.ShouldInvertAmounts(tbDetails, index)
            End If
            Return Result
        End Function

        Protected Overrides Sub OnGettingSQL()
            MyBase.OnGettingSQL()
            SQLMaster = Replace(SQLMaster, "[{ReportAccountID}]", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Account_ID")))
            SQLDetail = Replace(SQLDetail, "[{ReportAccountID}]", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Account_ID")))
            ' The dates are reduced to the day before formatting. The same values go into both
            ' master and detail so that both queries share one period.
            SQLMaster = Replace(SQLMaster, "[{ReportDateFrom}]", BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")).Date, DateFormat.ShortDate))
            SQLMaster = Replace(SQLMaster, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")).Date, DateFormat.ShortDate))
            SQLDetail = Replace(SQLDetail, "[{ReportDateFrom}]", BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")).Date, DateFormat.ShortDate))
            SQLDetail = Replace(SQLDetail, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")).Date, DateFormat.ShortDate))
        End Sub

    End Class
End Namespace
