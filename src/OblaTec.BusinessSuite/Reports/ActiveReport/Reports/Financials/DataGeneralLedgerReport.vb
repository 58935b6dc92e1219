' Fills placeholders in the general ledger master and detail SQL from the runtime properties.
' Company and sorting always get a value and fall back to 0 when their property is missing. The
' date placeholders are replaced only when the matching property is present.
Option Compare Text
Imports OblaTec.BW2Browser.ArchiveDocument

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataGeneralLedgerReport
        Inherits DataBinder

        Protected Overrides Sub OnGettingSQL()
            ' Get the account company.
            Dim AccountCompanyId As Long = 0
            ' A missing company property leaves AccountCompanyId at 0, so the query receives "0"
            ' instead of an unreplaced placeholder.
            If ReportEngine.RuntimeProperties.Item("Runtime_Company_ID") IsNot Nothing Then
                AccountCompanyId = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID"))
            End If
            SQLMaster = Replace(SQLMaster, "[{Runtime_Company_ID}]", AccountCompanyId.ToString)
            SQLDetail = Replace(SQLDetail, "[{Runtime_Company_ID}]", AccountCompanyId.ToString)

            Dim iValue As Integer = 0
            ' Sorting follows the same rule: when the property is absent, "0" is substituted.
            If ReportEngine.RuntimeProperties.Item("Runtime_Sorting") IsNot Nothing Then
                iValue = CInt(ReportEngine.RuntimeProperties.Item("Runtime_Sorting"))
            End If
            SQLDetail = Replace(SQLDetail, "[{Runtime_Sorting}]", iValue.ToString)
            SQLMaster = Replace(SQLMaster, "[{Runtime_Sorting}]", iValue.ToString)

            ' There is no fallback for the dates. If Runtime_DateFrom is missing, the literal
            ' [{ReportDateFrom}] stays in both queries. When present, the date is cut to the day,
            ' for example 14:30 becomes midnight, before GetTimeStamp formats it.
            If ReportEngine.RuntimeProperties.Item("Runtime_DateFrom") IsNot Nothing Then
                Dim DateFrom As DateTime = CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")).Date
                SQLDetail = Replace(SQLDetail, "[{ReportDateFrom}]", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(DateFrom, DateFormat.ShortDate))
                SQLMaster = Replace(SQLMaster, "[{ReportDateFrom}]", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(DateFrom, DateFormat.ShortDate))
            End If
            If ReportEngine.RuntimeProperties.Item("Runtime_DateUntil") IsNot Nothing Then
                Dim DateTo As DateTime = CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")).Date
                SQLDetail = Replace(SQLDetail, "[{ReportDateUntil}]", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(DateTo, DateFormat.ShortDate))
                SQLMaster = Replace(SQLMaster, "[{ReportDateUntil}]", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(DateTo, DateFormat.ShortDate))
            End If

        End Sub

    End Class

End Namespace
