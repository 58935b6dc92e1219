Imports OblaTec.BusinessSuite.Reports.ActiveReport
Imports OblaTec.BusinessSuite.Reports.ActiveReport.ReportBase
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Core
Imports OblaTec.BW2Global
Imports Nortavex.Business.Finance.GeneralLedger

Namespace Reports.ActiveReport.Reports.Financials

    ''' <summary>
    ''' Data binder for the account balance reports. It copies runtime properties into fields,
    ''' substitutes them into the detail and master SQL templates, then adds header columns and
    ''' grouped balances to the loaded tables. Finally it filters the detail rows down to the
    ''' balance-sheet or income-statement part chosen by the report GUID.
    ''' </summary>
    Public Class DataAccountBalanceReport
        Inherits DataBinder

        ''' <summary>
        ''' Filled from the runtime properties in OnGettingSQL and read again in OnAfterGetData to
        ''' build the interval text and to look up names. The SQL step must therefore run first.
        ''' </summary>
        Private m_DateFrom As Date
        Private m_DateUntil As Date
        Private m_AccountCompanyID As Int64
        Private m_AccountChartID As Int64
        Private m_WithProvisionals As String
        Private m_Criterions As String
        ''' <summary>
        ''' Starts as an empty string, so the quote-doubling Replace on the master SQL has text to
        ''' work on when no additional title is supplied.
        ''' </summary>
        Private m_AdditionalTitle As String = String.Empty

        Protected Overrides Sub OnGettingSQL()
            ' Each runtime property is optional. When a key is absent, the field keeps its default
            ' value (the minimum date, zero, or the initial string value).
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateFrom") Then m_DateFrom = CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom"))
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateUntil") Then m_DateUntil = CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil"))
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then m_AccountCompanyID = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID"))
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_AccountChart_ID") Then m_AccountChartID = CLng(ReportEngine.RuntimeProperties.Item("Runtime_AccountChart_ID"))
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_WithProvisionals") Then m_WithProvisionals = CStr(ReportEngine.RuntimeProperties.Item("Runtime_WithProvisionals"))
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Criterions") Then m_Criterions = CStr(ReportEngine.RuntimeProperties.Item("Runtime_Criterions"))
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_AdditionalTitle") Then m_AdditionalTitle = CStr(ReportEngine.RuntimeProperties.Item("Runtime_AdditionalTitle"))

            ' Replace runs from position 1 with count -1, so every occurrence of the placeholder
            ' is replaced, and CompareMethod.Text ignores case. Both dates are reduced to their
            ' date part and then formatted as short-date timestamps.
            SQLDetail = Replace(SQLDetail, "[{ReportDateFrom}]", BusinessProperty.GetTimeStamp(m_DateFrom.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
            SQLDetail = Replace(SQLDetail, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(m_DateUntil.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
            SQLDetail = Replace(SQLDetail, "[{ReportCompanyID}]", CStr(m_AccountCompanyID), 1, -1, CompareMethod.Text)
            SQLDetail = Replace(SQLDetail, "[{WithProvisionals}]", m_WithProvisionals, 1, -1, CompareMethod.Text)
            SQLDetail = Replace(SQLDetail, "[{Runtime_Accountplan_ID}]", CStr(m_AccountChartID), 1, -1, CompareMethod.Text)
            ' The zero-balance switch becomes "1" or "0" in the SQL. For example, a true
            ' Runtime_SuppressZero gives "1".
            SQLDetail = Replace(SQLDetail, "[{Runtime_Report_SuppressAccountsWithZeroBalance}]", If(CBool(ReportEngine.RuntimeProperties.Item("Runtime_SuppressZero")), "1", "0"), 1, -1, CompareMethod.Text)
            SQLDetail = Replace(SQLDetail, "[{Criterions}]", m_Criterions, 1, -1, CompareMethod.Text)

            ' The company list goes into the SQL as given. Without it the placeholder becomes "0".
            ' These two Replace calls use the default comparison, which is case-sensitive.
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Companies") Then
                SQLDetail = Replace(SQLDetail, "[{ReportCompanies}]", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Companies")))
            Else
                SQLDetail = Replace(SQLDetail, "[{ReportCompanies}]", "0")
            End If

            ' The master SQL gets only the dates, the company ID and the title, so it needs fewer
            ' placeholders than the detail SQL.
            SQLMaster = Replace(SQLMaster, "[{ReportDateFrom}]", BusinessProperty.GetTimeStamp(m_DateFrom.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
            SQLMaster = Replace(SQLMaster, "[{ReportDateUntil}]", BusinessProperty.GetTimeStamp(m_DateUntil.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
            SQLMaster = Replace(SQLMaster, "[{ReportCompanyID}]", CStr(m_AccountCompanyID), 1, -1, CompareMethod.Text)
            ' Single quotes in the title are doubled so the text stays inside an SQL string
            ' literal. For example, O'Brien becomes O''Brien.
            SQLMaster = Replace(SQLMaster, "[{ReportAdditionalTitle}]", Replace(m_AdditionalTitle, "'", "''"), 1, -1, CompareMethod.Text)
        End Sub

        ''' <summary>
        ''' Adds the header columns to the master table, fills its first row, computes the grouped
        ''' balances and filters the detail rows by report type.
        ''' </summary>
        Protected Overrides Sub OnAfterGetData()
            ' With no detail data, the method returns before adding any master columns, so no
            ' header values are set either.
            If TableDetail Is Nothing Then Exit Sub

            ' Each column is added only if it does not already exist, so calling this again on the
            ' same table does not add it twice.
            If Not TableMaster.Columns.Exists("Runtime_Account_Chart_Name") Then TableMaster.Columns.Add("Runtime_Account_Chart_Name", DataTypeEnum.tString)
            If Not TableMaster.Columns.Exists("Runtime_Account_Company_Name") Then TableMaster.Columns.Add("Runtime_Account_Company_Name", DataTypeEnum.tString)
            If Not TableMaster.Columns.Exists("Runtime_Balance_Interval") Then TableMaster.Columns.Add("Runtime_Balance_Interval", DataTypeEnum.tString)
            If Not TableMaster.Columns.Exists("Runtime_Currency_Code") Then TableMaster.Columns.Add("Runtime_Currency_Code", DataTypeEnum.tString)
            If Not TableMaster.Columns.Exists("Runtime_AdditionalTitle") Then TableMaster.Columns.Add("Runtime_AdditionalTitle", DataTypeEnum.tString)

            ' The interval text is built from the "from" date, then a space, the localized "to"
            ' caption and the "until" date. An example is "<from> To <until>".
            Dim s As String = ""

            Select Case True
                Case IsDate(m_DateFrom)
                    s &= Format(m_DateFrom, "Short Date")
            End Select

            Select Case True
                Case IsDate(m_DateUntil)
                    If s <> "" Then s &= " "
                    s &= ReportEngine.GetCaptionByKey("R_To") & " " & Format(m_DateUntil, "Short Date")
            End Select

            ' Only the first master row is filled, and only if the master query returned any rows.
            If TableMaster.RowCount > 0 Then
                TableMaster.SetValue(0, "Runtime_Account_Chart_Name", ReportEngine.GetItemTextMedium(m_AccountChartID))
                TableMaster.SetValue(0, "Runtime_Account_Company_Name", ReportEngine.GetItemTextMedium(m_AccountCompanyID))
                TableMaster.SetValue(0, "Runtime_Balance_Interval", s)
                ' The currency is taken from the company selected for the report. Its short item
                ' text follows the localized currency caption.
                Dim C As Int64 = GetCurrency(m_AccountCompanyID)
                TableMaster.SetValue(0, "Runtime_Currency_Code", ReportEngine.GetCaptionByKey("*_Currency_ID") & ": " & ReportEngine.GetItemTextShort(C))
                TableMaster.SetValue(0, "Runtime_AdditionalTitle", ReportEngine.RuntimeProperties.Item("Runtime_AdditionalTitle"))

            End If

            '---------------------------------------------------------------------------------------------------------------------------------
            ' Sommatorie interne
            '---------------------------------------------------------------------------------------------------------------------------------

            Dim reportType = GetReportType()
            ' CalculateGroupedSaldo receives the report type only when system accounts are
            ' requested. Otherwise it receives None.
            Dim accountBalanceReportHelper As AccountBalanceReportHelper = New AccountBalanceReportHelper(ReportEngine.Portal)
            Dim SystemAccountReportType As AccountBalanceReportType = AccountBalanceReportType.None
            If CBool(ReportEngine.RuntimeProperties.Item("Runtime_WithSystemAccounts")) Then SystemAccountReportType = GetReportType()
            accountBalanceReportHelper.CalculateGroupedSaldo(TableDetail, SystemAccountReportType)

            ' The detail filter keeps only rows whose Report_Type is 1 for balance sheets or 2 for
            ' income statements. The None type applies no filter.
            Select Case reportType
                Case AccountBalanceReportType.BalanceSheet
                    TableDetail.Filters.Add(TableDetail.Columns.Column("Report_Type").Index, FilterOperator.Equal, 1)
                    TableDetail.Filters.Filter()
                Case AccountBalanceReportType.IncomeStatement
                    TableDetail.Filters.Add(TableDetail.Columns.Column("Report_Type").Index, FilterOperator.Equal, 2)
                    TableDetail.Filters.Filter()
            End Select
        End Sub

        ''' <summary>
        ''' Maps the report GUID to a statement type. Any GUID not listed returns None. The function
        ''' is Overridable, so a derived binder can supply its own mapping.
        ''' </summary>
        Protected Overridable Function GetReportType() As AccountBalanceReportType
            Select Case ReportEngine.ReportGUID
                Case "94db43e7-779e-4428-9e14-b033bdd36f0d", "f4057ada-ed06-40d7-a5cd-ca3946ee7107", "b0152cc6-261f-449a-8ebc-6d3740199cb3", "9bffe5fd-c144-4e23-ba22-64dca40370da", "d4eec3a5-7ae2-433f-93be-d41886ea629b", "001eb0c8-d876-40c2-a2be-140d8438d24c"
                    Return AccountBalanceReportType.BalanceSheet
                Case "7d133d44-9f14-4533-afab-479cb889f197", "74b710a9-b090-4c87-93be-395c4ff12d8c", "0699fb98-0cd4-49d1-85c0-622438af4090", "01eefbf5-5a3b-418e-9e90-f3172c9625e1", "c7d308f2-0760-4522-b166-e6eba5fe692b"
                    Return AccountBalanceReportType.IncomeStatement
                Case Else
                    Return AccountBalanceReportType.None
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Binder for the container report. It adds the header text columns to the master table and
    ''' fills its first row from the runtime properties, then hands over to the base class.
    ''' </summary>
    Public Class DataAccountBalanceContainerReport
        Inherits DataBinder

        Protected Overrides Sub OnAfterGetData()
            ' C stays 0 when no company ID is supplied, and the currency is then looked up for
            ' company 0.
            Dim C As Int64 = 0
            Dim nCurrency As Int64 = 0

            ' All header columns are ensured before any values are set. The String type is the
            ' default in AddField.
            AddField("Runtime_AdditionalTitle")
            AddField("Runtime_Balance_Interval")
            AddField("Runtime_Account_Company_Name")
            AddField("Runtime_Account_Chart_Name")
            AddField("Runtime_Currency_Code")

            ' Values are written only when the master table has at least one row, and always to
            ' row 0.
            If TableMaster.RowCount <> 0 Then
                If ReportEngine.RuntimeProperties.ContainsKey("Runtime_AdditionalTitle") Then
                    TableMaster.SetValue(0, "Runtime_AdditionalTitle", CStr(ReportEngine.RuntimeProperties.Item("Runtime_AdditionalTitle")))
                End If
                ' Both dates are formatted as short dates and joined by the localized "to"
                ' caption, with single spaces in between.
                TableMaster.SetValue(0, "Runtime_Balance_Interval", Format(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")), "Short Date") & Space(1) & ReportEngine.GetCaptionByKey("R_To") & Space(1) & Format(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")), "Short Date"))

                If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then
                    C = CLng(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID"))
                    TableMaster.SetValue(0, "Runtime_Account_Company_Name", ReportEngine.GetItemTextMedium(C))
                End If

                If ReportEngine.RuntimeProperties.ContainsKey("Runtime_AccountChart_ID") Then
                    TableMaster.SetValue(0, "Runtime_Account_Chart_Name", ReportEngine.GetItemTextMedium(CLng(ReportEngine.RuntimeProperties.Item("Runtime_AccountChart_ID"))))
                End If
                nCurrency = GetCurrency(C)
                TableMaster.SetValue(0, "Runtime_Currency_Code", ReportEngine.GetCaptionByKey("*_Currency_ID") & ": " & ReportEngine.GetItemTextShort(nCurrency))
            End If

            ' The base processing runs after the header columns are filled.
            MyBase.OnAfterGetData()
        End Sub

        Private Sub AddField(ByVal Name As String, Optional ByVal Type As DataTypeEnum = DataTypeEnum.tString)
            If Not TableMaster.Columns.Exists(Name) Then TableMaster.Columns.Add(Name, Type)
        End Sub
    End Class

    ''' <summary>
    ''' Binder for the account balance list subreport. Before loading data, it fills the detail SQL
    ''' placeholders, using fixed sample values in the designer and the runtime properties
    ''' otherwise.
    ''' </summary>
    Public Class DataAccountBalanceListSubReport
        Inherits DataBinder

        Protected Overrides Sub OnBeforeGetData()
            ' In the designer there are no runtime properties, so the placeholders get fixed
            ' values. For a year Y, the range is Y-01-01 to Y-12-31.
            If ReportEngine.InDesignMode Then
                ReplaceDetail("Runtime_Company_ID", "0")
                ReplaceDetail("Runtime_AccountChart_ID", "0")
                ReplaceDetail("Runtime_DateFrom", Date.Today.Year.ToString & "-01-01")
                ReplaceDetail("Runtime_DateUntil", Date.Today.Year.ToString & "-12-31")
                ReplaceDetail("Runtime_WithProvisionals", "0")
                ReplaceDetail("Runtime_SuppressZero", "")
                ReplaceDetail("Runtime_Criterions", "")
            Else
                ' When there is no business item, or any of the six required properties is
                ' missing, the method returns early and the placeholders stay in the SQL
                ' unchanged.
                If ReportEngine.BusinessItem Is Nothing Then Exit Sub
                If CheckProperties("Runtime_Company_ID", "Runtime_AccountChart_ID", "Runtime_DateFrom", "Runtime_DateUntil", "Runtime_WithProvisionals", "Runtime_SuppressZero") = False Then Exit Sub
                ReplaceDetail("Runtime_Company_ID", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Company_ID")))
                ReplaceDetail("Runtime_AccountChart_ID", CStr(ReportEngine.RuntimeProperties.Item("Runtime_AccountChart_ID")))
                ' At runtime the dates are formatted as general-date timestamps, unlike the
                ' short-date text used in design mode.
                ReplaceDetail("Runtime_DateFrom", BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateFrom")), DateFormat.GeneralDate))
                ReplaceDetail("Runtime_DateUntil", BusinessProperty.GetTimeStamp(CDate(ReportEngine.RuntimeProperties.Item("Runtime_DateUntil")), DateFormat.GeneralDate))
                ReplaceDetail("Runtime_WithProvisionals", CStr(ReportEngine.RuntimeProperties.Item("Runtime_WithProvisionals")))
                ' When zero suppression is on, an SQL condition excluding rows whose debit plus
                ' credit is 0 is inserted. Otherwise the placeholder is removed.
                If CBool(ReportEngine.RuntimeProperties.Item("Runtime_SuppressZero")) Then ReplaceDetail("Runtime_SuppressZero", "AND NOT (tblDebitCredit.Debit + tblDebitCredit.Credit) = 0") Else ReplaceDetail("Runtime_SuppressZero", String.Empty)
                If ReportEngine.RuntimeProperties.ContainsKey("Runtime_Criterions") Then
                    ' The placeholder here is named "Criterions", without the Runtime_ prefix that
                    ' the property key has.
                    ReplaceDetail("Criterions", CStr(ReportEngine.RuntimeProperties.Item("Runtime_Criterions")))
                End If
            End If
        End Sub

        Private Sub ReplaceMaster(ByVal PropertyName As String, ByVal Value As String)
            SQLMaster = Replace(SQLMaster, "[{" & PropertyName & "}]", Value, 1, -1, CompareMethod.Text)
        End Sub

        ''' <summary>
        ''' Replaces every occurrence of "[{PropertyName}]" in the detail SQL, ignoring case.
        ''' </summary>
        Private Sub ReplaceDetail(ByVal PropertyName As String, ByVal Value As String)
            SQLDetail = Replace(SQLDetail, "[{" & PropertyName & "}]", Value, 1, -1, CompareMethod.Text)
        End Sub

        ''' <summary>
        ''' Returns True only if every listed key is present. An empty list returns True.
        ''' </summary>
        Private Function CheckProperties(ByVal ParamArray Properties() As String) As Boolean
            For Each P As String In Properties
                If Not ReportEngine.RuntimeProperties.ContainsKey(P) Then Return False
            Next
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Account sheet report. It keeps a running balance per account across the group header, detail
    ''' and footer sections: the header loads the opening balance, each detail row adds its signed
    ''' movement, and the footer prints the final totals.
    ''' </summary>
    Public Class AccountSheetReport
        Inherits ReportBase

        Private m_cDebit As ReportBase.ARControls.ARControl
        Private m_cCredit As ReportBase.ARControls.ARControl
        Private m_cAmountCC As ReportBase.ARControls.ARControl
        Private m_cAccountingSide As ReportBase.ARControls.ARControl
        Private m_cAccountCode As ReportBase.ARControls.ARControl
        Private m_cAccountType As ReportBase.ARControls.ARControl
        Private m_cSaldo As ReportBase.ARControls.ARControl
        ''' <summary>
        ''' Opening balances keyed by account ID, read from the runtime properties each time a new
        ''' account group starts. Missing tables or keys give 0.
        ''' </summary>
        Private m_htAccountBalances As Hashtable
        Private m_htAccountBalancesCC As Hashtable
        ''' <summary>
        ''' Read once in the constructor. It controls whether each account group ends with a page
        ''' break.
        ''' </summary>
        Private m_printOnSeparatePages As Boolean = False

        Public Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
            If ReportEngine.RuntimeProperties.ContainsKey("Runtime_OnSeparatePages") Then
                m_printOnSeparatePages = CBool(ReportEngine.RuntimeProperties("Runtime_OnSeparatePages"))
            End If
        End Sub

        Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)
            ' Static locals keep their values between OnFormat calls on the same instance. This
            ' lets the running balances carry from the header through each detail row to the
            ' footer.
            Static Saldo As Decimal = 0
            Static SaldoCC As Decimal = 0
            Static OldAccountCode As String = ""

            Select Case Section.Name
                Case "GroupHeader1"
                    Dim accountCode As String = CStr(Section.Controls.Item("GROUP_AccountCode").Value)
                    Dim currencySaldo As ReportBase.ARControls.ARControl = Section.Controls.Item("GROUP_StartSaldoCC")
                    Dim startSaldo As ReportBase.ARControls.ARControl = Section.Controls.Item("GROUP_StartSaldo")

                    ' A header that repeats the previous account code hides the start balances and
                    ' leaves the running totals as they are, so the balance continues instead of
                    ' resetting.
                    If OldAccountCode = accountCode Then
                        startSaldo.Visible = False
                        currencySaldo.Visible = False
                    Else
                        m_htAccountBalances = CType(ReportEngine.RuntimeProperties("Runtime_AccountBalances"), Hashtable)
                        m_htAccountBalancesCC = CType(ReportEngine.RuntimeProperties("Runtime_AccountBalancesCC"), Hashtable)
                        ' The account ID is read from detail row TableDetailRowIndex - 1 and used
                        ' as the key into both balance tables.
                        Dim accountID As Long = CLng(TableDetail.GetValue(TableDetailRowIndex - 1, "FinancialAccount_ID"))
                        If m_htAccountBalances IsNot Nothing AndAlso m_htAccountBalances.ContainsKey(accountID) Then
                            Saldo = CDec(m_htAccountBalances(accountID))
                        Else
                            Saldo = 0
                        End If
                        If m_htAccountBalancesCC IsNot Nothing AndAlso m_htAccountBalancesCC.ContainsKey(accountID) Then
                            SaldoCC = CDec(m_htAccountBalancesCC(accountID))
                        Else
                            SaldoCC = 0
                        End If
                        startSaldo.Visible = True
                        startSaldo.Value = Format(Saldo, "Standard")
                        currencySaldo.Visible = True
                        currencySaldo.Value = Format(SaldoCC, "Standard")
                        OldAccountCode = accountCode
                    End If
                Case "Detail"
                    Dim movement As Decimal = 0
                    Dim movementCC As Decimal = 0
                    Dim accountType As String = ""
                    Dim accountingSide As Boolean
                    m_cAccountingSide = Section.Controls.Item("DETAIL_AccountingSide")
                    m_cAccountCode = Section.Controls.Item("DETAIL_AccountCode")
                    m_cAccountType = Section.Controls.Item("DETAIL_AccountType")
                    m_cDebit = Section.Controls.Item("DETAIL_Debit")
                    m_cCredit = Section.Controls.Item("DETAIL_Credit")
                    m_cSaldo = Section.Controls.Item("DETAIL_Saldo")
                    m_cAmountCC = Section.Controls.Item("DETAIL_AmountCC")
                    ' If any required control is missing, the row is skipped and the running
                    ' balances stay unchanged.
                    If m_cDebit Is Nothing OrElse m_cCredit Is Nothing OrElse m_cSaldo Is Nothing OrElse m_cAccountingSide Is Nothing OrElse m_cAccountCode Is Nothing OrElse m_cAccountType Is Nothing Then Exit Select
                    If Not m_cAccountingSide.Value Is Nothing Then
                        ' Debit is shown only when the accounting side value equals the fixed
                        ' GUID. Otherwise credit is shown, and the credit amount is used below.
                        ' When the side value is Nothing, accountingSide stays False and the debit
                        ' amount is used.
                        m_cDebit.Visible = CStr(m_cAccountingSide.Value) = "b671e898-f6eb-43e4-ba29-dc21b21340d0"
                        m_cCredit.Visible = Not m_cDebit.Visible
                        accountingSide = m_cCredit.Visible
                    End If
                    If Not m_cAccountType.Value Is Nothing Then accountType = CStr(m_cAccountType.Value)
                    movementCC = CDec(m_cAmountCC.Value)
                    Dim multiplier As Decimal = 0
                    ' The sign multiplier is a decimal read from the cached item of the account
                    ' type. When there is no account type it stays 0, and the row adds nothing to
                    ' the balances.
                    If Not String.IsNullOrEmpty(accountType) Then multiplier = ReportEngine.Portal.Cache.GetItemDecimal(ReportEngine.Portal.GetItemIDbyGUID(accountType), "[{Dimension_CustomMoney01}]")
                    If accountingSide Then
                        movement = CDec(m_cCredit.Value)
                    Else
                        movement = CDec(m_cDebit.Value)
                        ' Debits use the negated multiplier. With a multiplier of 1, a credit of
                        ' 50 adds 50 and a debit of 100 subtracts 100, giving -50.
                        multiplier = -multiplier
                    End If
                    Saldo += (movement * multiplier)
                    ' The currency amount uses the same multiplier and sign as the chosen debit or
                    ' credit amount.
                    SaldoCC += (movementCC * multiplier)
                    m_cSaldo.Value = Format(Saldo, "Standard")
                Case "GroupFooter1"
                    Section.Controls.Item("GROUP_EndSaldo").Value = Format(Saldo, "Standard")
                    Section.Controls.Item("GROUP_EndSaldoCC").Value = Format(SaldoCC, "Standard")
                    ' The page break is enabled only when separate pages are requested and the
                    ' detail data is not at its end, so no break follows the last group.
                    CType(Section.Controls.Item("GROUP_PageBreak").InnerControl, GrapeCity.ActiveReports.SectionReportModel.PageBreak).Enabled = m_printOnSeparatePages AndAlso m_tbDetailEOF = False
            End Select
        End Sub
    End Class

End Namespace
