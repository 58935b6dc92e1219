' Binds the VAT trial balance data and formats the open-items reports at render time.
' DataVatTrialBalance reads the report parameters from the engine's runtime properties into fields
' in OnGettingSQL and substitutes them into the detail SQL placeholders. After the data is loaded,
' it writes header texts (company name, date interval, VAT accounting date, extra title) into the
' first master row; the fields carry the state between these two steps. OpenItemsBaseReport
' switches debit, credit and foreign-currency controls per section in OnFormat and OnBeforePrint.
' It uses a lazily cached company currency code to decide which amount columns show.
Imports Nortavex.Business

Namespace Reports.ActiveReport.Reports.Financials

    Public Class DataVatTrialBalance
        Inherits DataBinder

        ''' <summary>
        ''' These fields hold the parameters between OnGettingSQL and OnAfterGetData. A parameter
        ''' absent from the runtime properties leaves its field at the previous value or at the
        ''' default (Date.MinValue, 0, Nothing).
        ''' </summary>
        Private m_DateFrom As Date
        Private m_DateUntil As Date
        Private m_AccountCompanyID As Long
        Private m_VATAccountingID As Long
        Private m_WithProvisionals As String


        Protected Overrides Sub OnGettingSQL()
            If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateFrom") Then
                m_DateFrom = CDate(Me.ReportEngine.RuntimeProperties("Runtime_DateFrom"))
            End If
            If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_DateUntil") Then
                m_DateUntil = CDate(Me.ReportEngine.RuntimeProperties("Runtime_DateUntil"))
            End If
            If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_Company_ID") Then
                m_AccountCompanyID = CLng(Me.ReportEngine.RuntimeProperties("Runtime_Company_ID"))
            End If
            If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_VATAccounting_ID") Then
                m_VATAccountingID = CLng(Me.ReportEngine.RuntimeProperties("Runtime_VATAccounting_ID"))
            End If
            If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_WithProvisionals") Then
                m_WithProvisionals = CStr(Me.ReportEngine.RuntimeProperties("Runtime_WithProvisionals"))
            End If

            ' Each Replace starts at position 1, replaces every occurrence (count -1) and matches
            ' the placeholder case-insensitively. Only the date part is passed, formatted by
            ' GetTimeStamp.
            Me.SQLDetail = Replace(Me.SQLDetail, "[{ReportDateFrom}]", BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(m_DateFrom.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
            Me.SQLDetail = Replace(Me.SQLDetail, "[{ReportDateUntil}]", BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(m_DateUntil.Date, DateFormat.ShortDate), 1, -1, CompareMethod.Text)
            Me.SQLDetail = Replace(Me.SQLDetail, "[{ReportCompanyID}]", CStr(m_AccountCompanyID), 1, -1, CompareMethod.Text)
            Me.SQLDetail = Replace(Me.SQLDetail, "[{ReportVATAccountingID}]", CStr(m_VATAccountingID), 1, -1, CompareMethod.Text)
            Me.SQLDetail = Replace(Me.SQLDetail, "[{WithProvisionals}]", m_WithProvisionals, 1, -1, CompareMethod.Text)
        End Sub

        Protected Overrides Sub OnAfterGetData()

            ' Header fields are filled only when both the detail and master tables were loaded.
            If Not TableDetail Is Nothing AndAlso Not TableMaster Is Nothing Then

                ' Columns are added only if missing, so the step also works on a master table that
                ' already has them.
                If TableMaster.Columns.Exists("Runtime_Account_Company_Name") = False Then
                    TableMaster.Columns.Add("Runtime_Account_Company_Name", BW2Global.DataTypeEnum.tString)
                End If
                If TableMaster.Columns.Exists("Runtime_Balance_Interval") = False Then
                    TableMaster.Columns.Add("Runtime_Balance_Interval", BW2Global.DataTypeEnum.tString)
                End If
                If TableMaster.Columns.Exists("Runtime_VATAccounting_Date") = False Then
                    TableMaster.Columns.Add("Runtime_VATAccounting_Date", BW2Global.DataTypeEnum.tString)
                End If
                If TableMaster.Columns.Exists("Runtime_AdditionalTitle") = False Then
                    TableMaster.Columns.Add("Runtime_AdditionalTitle", BW2Global.DataTypeEnum.tString)
                End If
                ' Date.MinValue marks an unset bound. With both bounds the text is "<from> <R_To
                ' caption> <until>"; with only the upper bound it is "<R_To caption> <until>";
                ' with only the lower bound it is just "<from>"; with neither it is empty.
                Dim sInterval As String = ""
                Dim valueFrom As Object = If(m_DateFrom = Date.MinValue, Nothing, CObj(m_DateFrom))
                If valueFrom IsNot Nothing Then
                    sInterval &= Format(valueFrom, "Short Date")
                End If
                Dim valueUntil As Object = If(m_DateUntil = Date.MinValue, Nothing, CObj(m_DateUntil))
                If valueUntil IsNot Nothing Then
                    If sInterval <> "" Then sInterval &= " "
                    sInterval &= Me.ReportEngine.GetCaptionByKey("R_To") & " " & Format(valueUntil, "Short Date")
                End If

                'determine the date on which the VatAccounting takes the balance ...
                Dim dateVATAccounting As Date
                ' With ID 0 no query runs, and dateVATAccounting keeps the default Date value,
                ' which is still formatted into the header below.
                If (m_VATAccountingID <> 0) Then

                    'get the date of the choosen VatAccounting
                    dateVATAccounting = CType(Me.ReportEngine.Portal.GetSQLValue("SELECT FinancialTransfer_Date FROM terpFinancialTransfers WHERE FinancialTransfer_ID=" & CStr(m_VATAccountingID)), Date)
                End If
                ' Only the first master row receives the header values; an empty master table gets
                ' none.
                If TableMaster.RowCount > 0 Then
                    TableMaster.SetValue(0, "Runtime_Account_Company_Name", Me.ReportEngine.GetItemTextMedium(m_AccountCompanyID))
                    TableMaster.SetValue(0, "Runtime_Balance_Interval", sInterval)
                    ' The "Per" caption is lower-cased with the current culture and followed by
                    ' the short date, giving "per <date>".
                    TableMaster.SetValue(0, "Runtime_VATAccounting_Date", Me.ReportEngine.GetCaptionByKey("Per").ToLower(System.Globalization.CultureInfo.CurrentCulture) & " " & dateVATAccounting.ToShortDateString())
                    TableMaster.SetValue(0, "Runtime_AdditionalTitle", Me.ReportEngine.RuntimeProperties("Runtime_AdditionalTitle"))
                End If


            End If

        End Sub

    End Class

    ''' <summary>
    ''' Holds the render-time formatting shared by the open debtor and open creditor items reports.
    ''' </summary>
    Public Class OpenItemsBaseReport
        Inherits ReportBase

        ''' <summary>
        ''' Cache for CompanyCurrencyCode; Nothing means it has not been computed yet.
        ''' </summary>
        Private m_CompanyCurrencyCode As String

        Sub New(ByVal R As ReportEngine)
            MyBase.New(R)
        End Sub

        Protected ReadOnly Property CompanyCurrencyCode() As String
            Get
                ' Computed once per instance from Runtime_Company_ID: first the company currency
                ' ID via CurrencyCalculatorFactory, then its short item text. A missing text is
                ' stored as String.Empty, so later calls return the cache instead of recomputing.
                If m_CompanyCurrencyCode Is Nothing Then
                    Dim companyID As Long = CLng(Me.ReportEngine.RuntimeProperties("Runtime_Company_ID"))
                    Dim companyCurrencyId As Long = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(companyID).Id
                    m_CompanyCurrencyCode = Me.ReportEngine.GetItemTextShort(companyCurrencyId)
                    If m_CompanyCurrencyCode Is Nothing Then m_CompanyCurrencyCode = String.Empty
                End If

                Return m_CompanyCurrencyCode
            End Get
        End Property

        ''' <summary>
        ''' Null or empty codes count as the company currency. Otherwise the codes are compared
        ''' ignoring case, so "eur" against "EUR" gives False.
        ''' </summary>
        Protected Function DiffersFromCompanyCurrency(ByVal currencyCode As [String]) As Boolean
            Return (Not String.IsNullOrEmpty(currencyCode)) AndAlso [String].Compare(currencyCode, Me.CompanyCurrencyCode, True) <> 0
        End Function

        Protected Overrides Sub OnFormat(Section As ReportBase.ARSections.ARSection)
            Select Case Section.Name
                Case "Detail"
                    Dim foreignCurrency As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_ForeignCurrency")
                    Dim accountingSide As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_AccountingSide")
                    Dim DetailDebit As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_Debit")
                    Dim DetailCredit As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_Credit")
                    Dim detailDebit_Currency As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_Debit_Currency")
                    Dim detailCredit_Currency As ReportBase.ARControls.ARControl = Section.Controls("DETAIL_Credit_Currency")

                    ' Accounting side 0 shows the debit controls and hides credit; any other value
                    ' does the reverse. Without a side value, the existing visibility is kept.
                    If accountingSide IsNot Nothing AndAlso accountingSide.Value IsNot Nothing Then
                        If DetailDebit IsNot Nothing AndAlso DetailCredit IsNot Nothing Then
                            DetailDebit.Visible = CType(accountingSide.Value, Short) = 0S
                            DetailCredit.Visible = Not DetailDebit.Visible
                        End If

                        If detailDebit_Currency IsNot Nothing AndAlso detailCredit_Currency IsNot Nothing Then
                            detailDebit_Currency.Visible = CType(accountingSide.Value, Short) = 0S
                            detailCredit_Currency.Visible = Not detailDebit_Currency.Visible
                        End If
                    End If

                    ' The currency check then overrides the side. A foreign row hides the
                    ' company-currency debit and credit, leaving the currency pair as the side set
                    ' it; a company-currency row hides the currency pair. This branch expects all
                    ' four amount controls to exist whenever DETAIL_ForeignCurrency does.
                    If foreignCurrency IsNot Nothing Then
                        Dim isForeignCurrency As Boolean = DiffersFromCompanyCurrency(CType(foreignCurrency.Value, String))
                        If isForeignCurrency Then
                            DetailDebit.Visible = False
                            DetailCredit.Visible = False
                        Else
                            detailDebit_Currency.Visible = False
                            detailCredit_Currency.Visible = False
                        End If

                        ' The currency code label is shown only on foreign-currency rows.
                        foreignCurrency.Visible = isForeignCurrency
                    End If

            End Select
        End Sub

        Protected Overrides Sub OnBeforePrint(Section As ReportBase.ARSections.ARSection)
            MyBase.OnBeforePrint(Section)

            ' The two listed reports apply the group debit/credit logic in GroupFooter3; every
            ' other report does so in GroupHeader5.
            Select Case Me.ReportEngine.ReportGUID
                Case "75387ea9-7ba5-4bbd-b58a-22f4cc50a4e0", "bbd0e36b-2d09-470c-bbda-b8b1ad867736" 'Debtors and Creditors dashboard
                    Select Case Section.Name
                        Case "GroupFooter3"
                            HandleDebiCrediGrouper(Section)
                    End Select
                Case Else
                    Select Case Section.Name
                        Case "GroupHeader5"
                            HandleDebiCrediGrouper(Section)
                        Case "GroupFooter1"
                            Dim companyCredit As ReportBase.ARControls.ARControl = Section.Controls("COMPANY_Credit")
                            Dim companyDebit As ReportBase.ARControls.ARControl = Section.Controls("COMPANY_Debit")
                            If companyCredit IsNot Nothing AndAlso companyDebit IsNot Nothing Then
                                ' Credit shows only for a positive total; a zero, negative or
                                ' missing total shows the debit control instead.
                                companyCredit.Visible = companyCredit.Value IsNot Nothing AndAlso CDec(companyCredit.Value) > 0
                                companyDebit.Visible = Not companyCredit.Visible
                            End If

                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' Chooses between debit and credit at group level by the debit value's own sign, not by an
        ''' accounting side. For example, GROUP_Debit 0 shows GROUP_Credit. OnBeforePrint calls this
        ''' for the section that applies to the report.
        ''' </summary>
        Friend Sub HandleDebiCrediGrouper(ByVal Section As ARSections.ARSection)
            Dim GroupForeignCurrency As ReportBase.ARControls.ARControl = Section.Controls("GROUP_ForeignCurrency")
            Dim GroupDebit As ReportBase.ARControls.ARControl = Section.Controls("GROUP_Debit")
            Dim GroupCredit As ReportBase.ARControls.ARControl = Section.Controls("GROUP_Credit")
            Dim GroupDebit_Currency As ReportBase.ARControls.ARControl = Section.Controls("GROUP_Debit_Currency")
            Dim GroupCredit_Currency As ReportBase.ARControls.ARControl = Section.Controls("GROUP_Credit_Currency")

            If GroupDebit IsNot Nothing AndAlso GroupCredit IsNot Nothing Then
                GroupDebit.Visible = GroupDebit.Value IsNot Nothing AndAlso CDec(GroupDebit.Value) > 0
                GroupCredit.Visible = Not GroupDebit.Visible
            End If

            If GroupDebit_Currency IsNot Nothing AndAlso GroupCredit_Currency IsNot Nothing Then
                GroupDebit_Currency.Visible = GroupDebit_Currency.Value IsNot Nothing AndAlso CDec(GroupDebit_Currency.Value) > 0
                GroupCredit_Currency.Visible = Not GroupDebit_Currency.Visible
            End If

            ' Applies the same foreign-currency override as the detail row in OnFormat, with the
            ' same expectation that the four amount controls exist. Unlike the detail row, the
            ' currency label is always hidden here.
            If GroupForeignCurrency IsNot Nothing Then
                Dim isForeignCurrency As Boolean = DiffersFromCompanyCurrency(CType(GroupForeignCurrency.Value, String))
                If isForeignCurrency Then
                    GroupDebit.Visible = False
                    GroupCredit.Visible = False
                Else
                    GroupDebit_Currency.Visible = False
                    GroupCredit_Currency.Visible = False
                End If

                GroupForeignCurrency.Visible = False
            End If

        End Sub
    End Class

End Namespace
