' Builds the SQL for a creditor account balance statement and decides how each detail row is
' classified. Rows without a linked purchase document (BOID 0) are classified by the sign of their
' total; all other rows defer to the inherited creditor logic. After the inherited SQL setup, the
' account and date placeholders in both the master and detail queries are replaced with runtime
' values.
Option Compare Text
Imports OblaTec.BW2Browser.Tools

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataAccountBalanceStatementCreditorReport
        Inherits DataOpenCreditorItemsReport

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' A row without a purchase document counts as credit when its total is positive, for
        ''' example 150. A total of -150 or 0 is not credit.
        ''' </summary>
        Protected Overrides Function IsCreditBalance(tbDetails As Table, index As Integer) As Boolean
            Dim Result As Boolean
            If CLng(tbDetails.GetValue(index, "PurchaseDocument_BOID")) = 0 Then
                Result = CDec(tbDetails.GetValue(index, "PurchaseDocument_AmountTotal")) > 0
            Else
                Result = MyBase.IsCreditBalance(tbDetails, index)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' For rows without a purchase document, this mirrors the credit test: only a negative
        ''' total counts as debit. A zero total is therefore neither credit nor debit.
        ''' </summary>
        Protected Overrides Function IsDebitBalance(tbDetails As Table, index As Integer) As Boolean
            Dim Result As Boolean
            If CLng(tbDetails.GetValue(index, "PurchaseDocument_BOID")) = 0 Then
                Result = CDec(tbDetails.GetValue(index, "PurchaseDocument_AmountTotal")) < 0
            Else
                Result = MyBase.IsDebitBalance(tbDetails, index)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' For rows without a purchase document, the test is the same as the debit test, so exactly
        ''' the negative totals are inverted. For example, -150 is inverted and 150 is not.
        ''' </summary>
        Protected Overrides Function ShouldInvertAmounts(tbDetails As Table, index As Integer) As Boolean
            Dim Result As Boolean
            If CLng(tbDetails.GetValue(index, "PurchaseDocument_BOID")) = 0 Then
                Result = CDec(tbDetails.GetValue(index, "PurchaseDocument_AmountTotal")) < 0
            Else
                Result = MyBase.ShouldInvertAmounts(tbDetails, index)
            End If
            Return Result
        End Function

        Protected Overrides Sub OnGettingSQL()
            ' The base runs first, so the replacements below act on whatever query text it has
            ' left in SQLMaster and SQLDetail.
            MyBase.OnGettingSQL()
            SQLMaster = Replace(SQLMaster, "[{ReportAccountID}]", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Account_ID")))
            SQLDetail = Replace(SQLDetail, "[{ReportAccountID}]", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Account_ID")))
            ' Both dates are cut to the day with .Date and passed through GetTimeStamp in
            ' short-date form. Each placeholder is replaced in both queries so that master and
            ' detail cover the same period.
            SQLMaster = Replace(SQLMaster, "[{ReportDateFrom}]", BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")).Date, DateFormat.ShortDate))
            SQLMaster = Replace(SQLMaster, "[{ReportDateUntil}]", BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")).Date, DateFormat.ShortDate))
            SQLDetail = Replace(SQLDetail, "[{ReportDateFrom}]", BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")).Date, DateFormat.ShortDate))
            SQLDetail = Replace(SQLDetail, "[{ReportDateUntil}]", BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")).Date, DateFormat.ShortDate))
        End Sub

    End Class
End Namespace
