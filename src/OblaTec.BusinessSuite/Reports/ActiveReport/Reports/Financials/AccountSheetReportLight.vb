Imports OblaTec.BW2Browser.baseclasses.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.Reports.ActiveReportsBase
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.BaseControls
Imports OblaTec.BW2Global
Imports Nortavex.Business.Objects
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.Financials


Namespace Reports.ActiveReport.Reports.Financials
''' <summary>
''' Formats an account sheet with a running balance per account. A group header takes the account's
''' opening balance from the "Runtime_AccountBalances" hashtable that the data binders in this
''' namespace publish. Each detail row adds its debit or credit amount, weighted by a factor cached
''' for its account type, and the group footer prints the total reached. The balance and the last
''' account code are Static locals of OnFormat, kept per report instance, so the result depends on
''' header, detail rows and footer being formatted in that order.
''' </summary>
Public Class AccountSheetReportLight
    Inherits ReportBase

#Region "Form/Terminate"
    Public Sub New(R As ReportEngine)
        MyBase.New(R)

        ' Without this key the flag stays False and no group footer page break is ever enabled.
        If Me.ReportEngine.RuntimeProperties.ContainsKey("Runtime_OnSeparatePages") Then
            m_printOnSeparatePages = CType(Me.ReportEngine.RuntimeProperties("Runtime_OnSeparatePages"), Boolean)
        End If
    End Sub

#End Region

#Region "Public Properties"
#End Region

#Region "Private Fields"
    Private m_cDebit As ARControls.ARControl
    Private m_cCredit As ARControls.ARControl
    Private m_cAccountingSide As ARControls.ARControl
    Private m_cAccountCode As ARControls.ARControl
    Private m_cAccountType As ARControls.ARControl
    Private m_cSaldo As ARControls.ARControl
    Private m_htAccountBalances As Hashtable
    Private m_printOnSeparatePages As Boolean = False


#End Region

#Region "Protected Methods"
    Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
        Static ldecPreviousSaldo As Decimal = 0.0
        Static lsPreviousAccountCode As String = ""
        Dim lbIsKrefit As Boolean

        Select Case Section.Name
            Case "GroupHeader1"
                Dim lsAccountCode As String = CStr(Section.Controls("GROUP_AccountCode").Value)
                Dim ltbGROUP_StartSaldo As ARControls.ARControl = Section.Controls("GROUP_StartSaldo")

                ' Only a change of account code reloads the opening balance; a header for the same
                ' code again hides the start balance and leaves the running total as it is.
                If Not lsPreviousAccountCode = lsAccountCode Then
                    m_htAccountBalances = CType(Me.ReportEngine.RuntimeProperties.Item("Runtime_AccountBalances"), Hashtable)
                    ' The ID comes from the detail row before TableDetailRowIndex; a missing
                    ' hashtable or ID gives an opening balance of 0.
                    Dim lnAccountID As Long = TableDetail.GetValue(TableDetailRowIndex - 1, "FinancialAccount_ID")
                    If Not m_htAccountBalances Is Nothing AndAlso m_htAccountBalances.ContainsKey(lnAccountID) Then
                        ldecPreviousSaldo = CType(m_htAccountBalances(lnAccountID), Decimal)
                    Else
                        ldecPreviousSaldo = 0.0
                    End If

                    ltbGROUP_StartSaldo.Visible = True
                    ltbGROUP_StartSaldo.Value = Format(ldecPreviousSaldo, "Standard")
                    lsPreviousAccountCode = lsAccountCode
                Else
                    ltbGROUP_StartSaldo.Visible = False
                End If
            Case "Detail"
                Dim ldecSaldo As Decimal = 0.0
                Dim lDecDebitCredit As Decimal = 0.0
                Dim lsTypeGuid As String = ""
                m_cAccountingSide = Section.Controls("DETAIL_AccountingSide")
                m_cAccountCode = Section.Controls("DETAIL_AccountCode")
                m_cAccountType = Section.Controls("DETAIL_AccountType")
                m_cDebit = Section.Controls("DETAIL_Debit")
                m_cCredit = Section.Controls("DETAIL_Credit")
                m_cSaldo = Section.Controls("DETAIL_Saldo")

                ' If any of the six detail controls is missing, the row neither changes nor shows
                ' the balance.
                If Not m_cDebit Is Nothing AndAlso Not m_cCredit Is Nothing AndAlso Not m_cSaldo Is Nothing AndAlso Not m_cAccountingSide Is Nothing AndAlso Not m_cAccountCode Is Nothing AndAlso Not m_cAccountType Is Nothing Then
                    If Not m_cAccountingSide.Value Is Nothing Then
                        ' Debit shows only when the side equals this fixed GUID; any other side
                        ' shows credit. A Nothing side leaves visibility as it was, and the row
                        ' counts as debit.
                        m_cDebit.Visible = (CType(m_cAccountingSide.Value, String) = "b671e898-f6eb-43e4-ba29-dc21b21340d0")
                        m_cCredit.Visible = Not m_cDebit.Visible
                        lbIsKrefit = m_cCredit.Visible
                    End If

                    If Not m_cAccountType.Value Is Nothing Then
                        lsTypeGuid = CStr(m_cAccountType.Value)
                    End If

                    'Ermitteln Soll/Habensatz
                    Dim ldecDebitCreditFactor As Decimal = 0
                    If Not String.IsNullOrEmpty(lsTypeGuid) Then
                        ' Without a type GUID the factor stays 0, so the row leaves the balance
                        ' unchanged.
                        ldecDebitCreditFactor = ReportEngine.Portal.Cache.GetItemDecimal(ReportEngine.Portal.GetItemIDbyGUID(lsTypeGuid), "[{Dimension_CustomMoney01}]")
                    End If
                    If lbIsKrefit Then
                        ldecSaldo = CDec(m_cCredit.Value)
                    Else
                        ldecSaldo = CDec(m_cDebit.Value)
                        ' Debit amounts use the negated factor: with factor 1 and opening 100,
                        ' debit 30 gives 100 + 30 × −1 = 70, then credit 20 gives 70 + 20 × 1 =
                        ' 90.
                        ldecDebitCreditFactor = -ldecDebitCreditFactor

                    End If
                    'Ermitteln Saldo
                    ldecPreviousSaldo = ldecPreviousSaldo + (ldecSaldo * ldecDebitCreditFactor)
                    m_cSaldo.Value = Format(ldecPreviousSaldo, "Standard")
                End If
            Case "GroupFooter1"

                Section.Controls("GROUP_EndSaldo").Value = Format(ldecPreviousSaldo, "Standard")

                ' Enabled only when separate pages were requested and the base's m_tbDetailEOF
                ' flag is False.
                CType(Section.Controls("GROUP_PageBreak").InnerControl, GrapeCity.ActiveReports.SectionReportModel.PageBreak).Enabled = m_printOnSeparatePages AndAlso Not m_tbDetailEOF

        End Select
    End Sub
#End Region


End Class
End Namespace
