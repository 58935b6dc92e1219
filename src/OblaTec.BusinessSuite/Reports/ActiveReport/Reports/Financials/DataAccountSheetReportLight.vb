Imports OblaTec.BW2Browser.baseclasses.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Objects
Imports OblaTec.Base.baseclasses.Info.Reports.ActiveReportsBase
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.Financials


Namespace Reports.ActiveReport.Reports.Financials
''' <summary>
''' Loads the parameters and header data for a light account sheet. OnGettingSQL reads the runtime
''' properties into fields and fills the SQLDetail placeholders. OnAfterGetData reuses those fields
''' to write header captions to master row 0 and to store one map of opening balances. The map goes
''' to "Runtime_AccountBalances", the key AccountSheetReportLight reads in its group headers, and is
''' computed with the "CC" argument. OnAfterGetData does nothing when TableDetail is Nothing, so no
''' balances are stored then.
''' </summary>
Public Class DataAccountSheetReportLight
    Inherits DataBinder

#Region "Private Fields"
    Private m_DateFrom As DateTime
    Private m_DateUntil As DateTime
    Private m_AccountCompanyID As Long
    Private m_AccountChartID As Long
    Private m_AccountCodeFrom As String
    Private m_AccountCodeUntil As String
    Private m_WithProvisionals As String

#End Region

#Region "Protected Methods"
    Protected Overrides Sub OnGettingSQL()
        ' A key that is absent leaves the field unchanged, which on a new instance is the type
        ' default: Nothing for the strings, 0 for the IDs and DateTime.MinValue for the dates.
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_AccountCodeFrom") Then
            m_AccountCodeFrom = CType(Me.ReportEngine.RuntimeProperties("Runtime_AccountCodeFrom"), String)
        End If
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_AccountCodeUntil") Then
            m_AccountCodeUntil = CType(Me.ReportEngine.RuntimeProperties("Runtime_AccountCodeUntil"), String)
        End If
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateFrom") Then
            m_DateFrom = CType(Me.ReportEngine.RuntimeProperties("Runtime_DateFrom"), DateTime)
        End If
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateUntil") Then
            m_DateUntil = CType(Me.ReportEngine.RuntimeProperties("Runtime_DateUntil"), DateTime)
        End If
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then
            m_AccountCompanyID = CType(Me.ReportEngine.RuntimeProperties("Runtime_Company_ID"), Long)
        End If
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_AccountChart_ID") Then
            m_AccountChartID = CType(Me.ReportEngine.RuntimeProperties("Runtime_AccountChart_ID"), Long)
        End If

        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_WithProvisionals") Then
            m_WithProvisionals = CType(Me.ReportEngine.RuntimeProperties("Runtime_WithProvisionals"), String)
        End If

        ' Placeholders are matched without regard to case and every occurrence is replaced; each
        ' date is cut to midnight before GetTimeStamp renders it.
        SQLDetail = Replace(SQLDetail, "[{ReportDateFrom}]", BusinessProperty.GetTimeStamp(m_DateFrom.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
        SQLDetail = Replace(SQLDetail, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(m_DateUntil.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
        SQLDetail = Replace(SQLDetail, "[{ReportCompanyID}]", CStr(m_AccountCompanyID), 1, -1, CompareMethod.Text)
        ' Quotes in the codes are doubled, so A'1 becomes A''1, as SQL string literals require.
        SQLDetail = Replace(SQLDetail, "[{ReportAccountCodeFrom}]", Replace(m_AccountCodeFrom, "'", "''"), 1, -1, CompareMethod.Text)
        SQLDetail = Replace(SQLDetail, "[{ReportAccountCodeUntil}]", Replace(m_AccountCodeUntil, "'", "''"), 1, -1, CompareMethod.Text)
        ' Passed into the query text exactly as given.
        SQLDetail = Replace(SQLDetail, "[{WithProvisionals}]", m_WithProvisionals, 1, -1, CompareMethod.Text)
    End Sub

    Protected Overrides Sub OnAfterGetData()

        If Not TableDetail Is Nothing Then
            If Not TableDetail.Columns.Exists("Structure_Code_MaxParent") Then TableDetail.Columns.Add("Structure_Code_MaxParent")

            ' Header values go to master columns that are created once and set on row 0 only.
            If Not TableMaster.Columns.Exists("Runtime_Account_Chart_Name") Then TableMaster.Columns.Add("Runtime_Account_Chart_Name")
            If Not TableMaster.Columns.Exists("Runtime_Account_Company_Name") Then TableMaster.Columns.Add("Runtime_Account_Company_Name")
            If Not TableMaster.Columns.Exists("Runtime_Balance_Interval") Then TableMaster.Columns.Add("Runtime_Balance_Interval")
            If Not TableMaster.Columns.Exists("Runtime_AccountCode_Interval") Then TableMaster.Columns.Add("Runtime_AccountCode_Interval")
            If Not TableMaster.Columns.Exists("Runtime_Company_Base_Currency_Code") Then TableMaster.Columns.Add("Runtime_Company_Base_Currency_Code")
            If Not TableMaster.Columns.Exists("Runtime_AdditionalTitle") Then TableMaster.Columns.Add("Runtime_AdditionalTitle")

            Dim lsInterval As String = ""
            Dim lo As Object
            lo = m_DateFrom
            ' The check always succeeds for a boxed DateTime, so the text is always from-date,
            ' space, R_To caption, space, until-date, in Short Date format.
            If Not lo Is Nothing Then
                lsInterval &= Format(lo, "Short Date")
            End If
            lo = m_DateUntil
            If Not lo Is Nothing Then
                If lsInterval <> "" Then
                    lsInterval &= " "
                End If
                lsInterval &= ReportEngine.GetCaptionByKey("R_To") & " " & Format(lo, "Short Date")
            End If

            Dim lsAccountCodeInterval As String = ""
            ' Nothing compares equal to "" here, so the code range caption needs both codes to be
            ' non-empty.
            If m_AccountCodeFrom <> "" AndAlso m_AccountCodeUntil <> "" Then
                lsAccountCodeInterval = ReportEngine.GetCaptionByKey("*_FinancialAccount_ID") & " " & m_AccountCodeFrom & " " & ReportEngine.GetCaptionByKey("R_To") & " " & m_AccountCodeUntil
            End If

            If TableMaster.RowCount > 0 Then
                TableMaster.SetValue(0, "Runtime_Account_Chart_Name", ReportEngine.GetItemTextMedium(m_AccountChartID))
                TableMaster.SetValue(0, "Runtime_Account_Company_Name", ReportEngine.GetItemTextMedium(m_AccountCompanyID))
                TableMaster.SetValue(0, "Runtime_Balance_Interval", lsInterval)
                TableMaster.SetValue(0, "Runtime_AccountCode_Interval", lsAccountCodeInterval)
                ' The currency text is the short text of the company's currency item, found by
                ' company ID.
                TableMaster.SetValue(0, "Runtime_Company_Base_Currency_Code", ReportEngine.GetItemTextShort(Nortavex.Business.CurrencyCalculatorFactory.Instance.GetCompanyCurrency(m_AccountCompanyID).ID))
                TableMaster.SetValue(0, "Runtime_AdditionalTitle", ReportEngine.RuntimeProperties("Runtime_AdditionalTitle"))
            End If

            ' Holds balances for the company and code range as of m_DateFrom, computed with "CC";
            ' AccountSheetReportLight takes each entry, keyed by FinancialAccount_ID, as the
            ' opening balance of an account group.
            ReportEngine.RuntimeProperties("Runtime_AccountBalances") = FinancialsBase.GetFinancialAccountBalances(m_AccountCompanyID, m_AccountCodeFrom, m_AccountCodeUntil, m_DateFrom, "CC")
        End If
    End Sub
#End Region

End Class
End Namespace
