' Revalues foreign-currency account balances as a financial document. The user picks a currency
' and two rates. A menu action then finds each matching account and measures the gap between its
' booked company-currency (CC) and base-currency (BC) amounts and the amounts those rates give.
' Each gap is posted against the company's exchange-difference account. OnCreate refills the
' runtime inputs from saved items and OnPropertyChanged presets the rates from the currency
' calculator. OnMenuItemClick checks the posting period and confirms before
' CreateAccountingEntries rebuilds every item in one transactional script, after which SetReadOnly
' locks the inputs.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Global

Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Finance

Namespace Financials.Documents
    Public Class ExchangeRateDifferenceDocument
        Inherits FinancialDocumentBase


#Region "Overrides"
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The enabled state is taken once, from the document's read-only flag at creation.
            Menus.Add("CreateAccountingEntries", "CreateAccountingEntries", "financialentryitem1").Enabled = Not [ReadOnly]

            ' Currency and both rates are document-level inputs kept only in these runtime
            ' properties. CreateAccountingEntries copies them onto every item it writes, which is
            ' what lets OnCreate read them back.
            With Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True) ' Right below the date property
                .BrowseGUID = "f868ae80-3f70-408a-84ed-080733bd1af5"
                .RequiresValue = True
            End With

            Properties.Add("Runtime_Input_CurrencyRate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True).RequiresValue = True

            Properties.Add("Runtime_CurrencyRate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True).RequiresValue = True

            ' A nonzero ID converts to True, so only saved documents reload their inputs. MAX
            ' works as a pick-one because every item written by CreateAccountingEntries carries
            ' the same currency, BC rate and input rate.
            If ID Then
                Dim mytable As Tools.Table = GetTable("SELECT MAX(FinancialDocumentItem_Currency_ID) AS CurrID, MAX(FinancialDocumentItem_Input_CurrencyRate) AS InputRate, MAX(FinancialDocumentItem_CurrencyRate) AS Rate FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID)
                If mytable.RowCount > 0 Then
                    Properties("Runtime_Currency_ID").ManagedValue = CDec(mytable.GetValue(0, "CurrID"))
                    Properties("Runtime_Input_CurrencyRate").ManagedValue = CDec(mytable.GetValue(0, "InputRate"))
                    Properties("Runtime_CurrencyRate").ManagedValue = CDec(mytable.GetValue(0, "Rate"))
                End If
            End If
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Rerunning the lock on every layout keeps it in step with whether the document has
            ' items.
            SetReadOnly()
        End Sub
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Host.ToolBar.Add(Menus("CreateAccountingEntries"), True, 0)

        End Sub

        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            ' AndAlso short-circuits, so the item count query runs only for a saved, editable
            ' document shown in a host. Once items exist they were computed from the date,
            ' company, site, currency and rates, so these are frozen to keep the stored entries
            ' consistent with them.
            If ID AndAlso Not [ReadOnly] AndAlso Host IsNot Nothing AndAlso CInt(GetSQLValue("SELECT COUNT(*) FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID)) > 0 Then
                Properties("FinancialDocument_Date").ReadOnly = True
                Properties("Runtime_Currency_ID").ReadOnly = True
                Properties("Runtime_Input_CurrencyRate").ReadOnly = True
                Properties("Runtime_CurrencyRate").ReadOnly = True
                Properties("FinancialDocument_Company_ID").ReadOnly = True
                Properties("FinancialDocument_CompanySite_ID").ReadOnly = True
            End If
        End Sub
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Both rates depend on the company as well as the currency, so a change to either
            ' recomputes them.
            If sender.Name = "Runtime_Currency_ID" OrElse sender.Name = "FinancialDocument_Company_ID" Then
                Dim CurrencyID As Long = CLng(Properties("Runtime_Currency_ID").Value)
                ' Zero IDs convert to False, so nothing is preset until both a currency and a
                ' company are chosen.
                If CurrencyID AndAlso CompanyId Then
                    Dim CC As ICurrencyCalculator = CurrencyCalculatorFactory.Instance

                    ' A zero company currency skips this block and leaves the input rate as it
                    ' was.
                    If GetCompanyCurrency() Then
                        ' Posting in the company's own currency needs no conversion, so the rate
                        ' is fixed at 1 and locked. Otherwise the calculator's cross rate is
                        ' proposed and stays editable.
                        If CurrencyID = GetCompanyCurrency() Then
                            Properties("Runtime_Input_CurrencyRate").ManagedValue = 1
                            Properties("Runtime_Input_CurrencyRate").ReadOnly = True
                        Else
                            Properties("Runtime_Input_CurrencyRate").ManagedValue = CC.GetCrossRate(CurrencyID, GetCompanyCurrency(), CompanyId)
                            Properties("Runtime_Input_CurrencyRate").ReadOnly = False
                        End If
                    End If

                    ' The BC rate follows the same rule against the calculator's base currency
                    ' rather than the company currency.
                    If CurrencyID = CC.BaseCurrency.Id Then
                        Properties("Runtime_CurrencyRate").ManagedValue = 1
                        Properties("Runtime_CurrencyRate").ReadOnly = True
                    Else
                        Properties("Runtime_CurrencyRate").ManagedValue = CC.GetExchangeRate(CurrencyID, CompanyId)
                        Properties("Runtime_CurrencyRate").ReadOnly = False
                    End If

                End If
            End If

        End Sub

        Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "CreateAccountingEntries"
                    Dim ae As OblaTec.BW2Browser.Controls.TreeGrid = Nothing

                    Dim PostingPeriodPermissionSvc = ContainerFactory.GetItem(Of Business.Finance.PostingPeriod.IPostingPeriodPermissionService)
                    ' Posting is checked for the general ledger at the document date. On refusal,
                    ' focus moves to the date field so the user can pick an allowed period, and no
                    ' entries are touched.
                    If Not PostingPeriodPermissionSvc.HasPermission(Business.Finance.PostingPeriod.PostingPeriodPermissions.GeneralLedger, DocumentDate, CompanyId, CompanySiteId) Then
                        ShowInformation(Of IInteractive)("NoBookingCauseOfLimitation", "Prime")
                        Properties("FinancialDocument_Date").SetFocus()
                        Exit Sub
                    End If
                    ' Any failure to find the grid leaves ae as Nothing, which is then treated
                    ' like a document without entries, so no confirmation is asked.
                    Try
                        ae = DirectCast(Host.Control("TGAccountingEntries"), OblaTec.BW2Browser.Controls.TreeGrid)
                    Catch
                    End Try
                    ' OrElse short-circuits, so the delete question appears only when the grid
                    ' already holds rows. Answering No does nothing. After regeneration,
                    ' SetReadOnly locks the inputs because items now exist.
                    If ae Is Nothing OrElse ae.InnerTable.RowCount = 0 OrElse MsgBox("AccountingEntriesDelete", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo) = MessageBoxButton.Yes Then
                        CreateAccountingEntries()
                        SetReadOnly()
                    End If

            End Select
        End Sub

#End Region

        ''' <summary>
        ''' The sign is read through the cache from the account's type dimension (its CustomMoney01
        ''' value). It is used directly as a factor in the item signs and amounts below.
        ''' </summary>
        Private Function GetFinancialAccountSign(faID As Long) As Decimal
            Dim ftId As Long = Portal.Cache.GetItemID(faID, "[{FinancialAccount_Type_Dimension_ID}]")
            Dim sign As Decimal = Portal.Cache.GetItemDecimal(ftId, "[{Dimension_CustomMoney01}]")

            Return sign
        End Function

#Region "Actions"
        <CallableAction()>
        Public Sub CreateAccountingEntries()
            Try
                Application.Hourglass()
                ' Deletes and inserts are only queued in the script. Because begin-transaction and
                ' commit-on-execute are queued first, removing the old items and writing the new
                ' ones reach the database together at DBS.Execute. An exception before that point
                ' skips Execute.
                Using DBS As DBScript = Portal.CreateTransactionalDBScript
                    DBS.AddBeginTransaction()
                    DBS.AddCommitAllTransactionsOnExecute()

                    Silent = True 'Delete Differences needs to be in transactional scope  

                    Save()

                    Dim query As String = "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID
                    ' Queues removal of every existing item of this document. It runs only on
                    ' Execute, so the balance query below is built and read before the delete
                    ' takes effect.
                    DBS.AddDeleteItemsUnchecked(query, Constants.Finance.Objects.AccountingEntryRateDifference.Id)

                    Dim cc As ICurrencyCalculator = CurrencyCalculatorFactory.Instance
                    Dim NewCurrency As Long = CLng(Properties("Runtime_Currency_ID").Value)
                    Dim CompanyCurrencyId As Long = GetCompanyCurrency()
                    ' The company-currency rate on the document date is stamped on every item as
                    ' its CC rate.
                    Dim CompanyExchangeRate As Decimal = cc.GetExchangeRate(CompanyCurrencyId, CompanyID, DocumentDate)
                    Dim ExchangeRateDifferenceFinancialAccountId As Long = Portal.Cache.GetItemID(CompanyID, "[{Company_ExchangeRateDiff_FinancialAccount_ID}]")
                    Dim ExchangeRateDifferenceFinancialAccountSign As Decimal = GetFinancialAccountSign(ExchangeRateDifferenceFinancialAccountId)
                    Dim InputRate As Decimal = CDec(Properties("Runtime_Input_CurrencyRate").Value)
                    Dim BCRate As Decimal = CDec(Properties("Runtime_CurrencyRate").Value)
                    ' The balance window runs from the start of the accounting period containing
                    ' the document date up to the document date. Both ends are rendered as
                    ' short-date timestamps for the SQL text.
                    Dim startOfAcctPeriod As String = BusinessProperty.GetTimeStamp(GetDateStartAccountingPeriod(CompanyID, CDate(Properties("FinancialDocument_Date").Value)), DateFormat.ShortDate)
                    Dim endDate As String = BusinessProperty.GetTimeStamp(CDate(Properties("FinancialDocument_Date").Value), DateFormat.ShortDate)
                    ' Only documents whose status dimension matches this GUID-looked-up status are
                    ' summed.
                    Dim BookedStatus As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")


                    ' Returns one row per financial account, holding the summed account-currency
                    ' (FAC), CC and BC amounts. Rows are limited to this company's documents in
                    ' that status, dated inside the window, excluding the source document. Only
                    ' accounts with a nonzero special dimension and whose own currency is the
                    ' chosen currency are included.
                    query = "SELECT SUM(FinancialDocumentItem_AmountFAC) AS BalanceFAC, SUM(FinancialDocumentItem_AmountCC) AS BalanceCC, SUM(FinancialDocumentItem_AmountBC) AS BalanceBC, FinancialAccount_ID FROM terpFinancialDocumentsItems"
                    query += " INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID INNER JOIN terpFinancialAccounts ON FinancialDocumentItem_FinancialAccount_ID=FinancialAccount_ID AND COALESCE(FinancialAccount_Special_Dimension_ID,0) <> 0 AND FinancialAccount_Currency_ID=" & NewCurrency
                    query += " WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_Status_Dimension_ID=" & BookedStatus & " AND FinancialDocument_ID <> " & CLng(Properties("FinancialDocument_Source_FinancialDocument_ID").Value) & " AND FinancialDocument_Date BETWEEN " & startOfAcctPeriod & " AND " & endDate
                    query += " GROUP BY FinancialAccount_ID"

                    Dim myTable As Tools.Table = GetTable(query)
                    Dim progress As Integer = 0
                    For iRow As Integer = 0 To myTable.RowCount - 1
                        ' Progress shows rows finished before the current one. With 4 rows it
                        ' reads 0/4 at 0%, then 25%, 50% and 75%. An empty table skips the loop,
                        ' so there is no division by zero.
                        ProgressBarVisible = True
                        ProgressBarText = CStr(progress) & "/" & myTable.RowCount
                        ProgressBarPercent = 100 * progress / myTable.RowCount
                        progress += 1

                        Dim BalanceFAC As Decimal = CDec(myTable.GetValue(iRow, "BalanceFAC"))
                        Dim BalanceCC As Decimal = CDec(myTable.GetValue(iRow, "BalanceCC"))
                        Dim BalanceBC As Decimal = CDec(myTable.GetValue(iRow, "BalanceBC"))

                        Dim Balance As Decimal
                        Dim BalanceBCRateDiff As Decimal
                        Dim FaID As Long = CLng(myTable.GetValue(iRow, "FinancialAccount_ID"))
                        Dim FaSign As Decimal = GetFinancialAccountSign(FaID)

                        ' Balance is the CC difference: the account's FAC balance converted at the
                        ' input rate, minus what was booked in CC. For example, if conversion
                        ' gives 1100 and 1050 was booked, Balance is 50. BalanceBCRateDiff does
                        ' the same against BC at the BC rate.
                        Balance = cc.ChangeUsingRate(BalanceFAC, NewCurrency, cc.GetCompanyCurrency(CompanyID).Id, InputRate) - BalanceCC
                        BalanceBCRateDiff = cc.ChangeUsingRate(BalanceFAC, NewCurrency, cc.BaseCurrency.Id, BCRate) - BalanceBC

                        Dim isCredit As Boolean = False
                        ' A nonzero Decimal converts to True. isCredit is set only when the BC
                        ' difference is nonzero and has the same sign as Balance, so one pair of
                        ' items can carry both. Per account this yields 0, 2 or 4 items: both
                        ' differences zero gives none, and opposite signs give a CC pair plus a
                        ' BC-only pair.
                        If Balance Then
                            isCredit = BalanceBCRateDiff AndAlso Math.Sign(BalanceBCRateDiff) = Math.Sign(Balance) ' BalanceBCRateDiff was zero after applying of special conversation.

                            ' The first item of the pair goes on the revalued account itself.
                            Dim item As BusinessItem = CreateItem(Constants.Finance.Objects.AccountingEntryRateDifference.Guid, False)
                            item.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = ID
                            item.Properties("FinancialDocumentItem_Currency_ID").Value = NewCurrency
                            item.Properties("FinancialDocumentItem_CurrencyRate").Value = BCRate
                            item.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = FaID
                            item.Properties("FinancialDocumentItem_FinancialAccountSign").Value = FaSign

                            ' For example, Balance -30 with account sign 1 gives Sign -1, which
                            ' selects the second accounting side.
                            Dim Sign As Decimal = Math.Sign(Balance) * FaSign
                            item.Properties("FinancialDocumentItem_Sign").Value = Sign

                            ' A positive sign selects the first accounting-side dimension. Zero or
                            ' negative selects the other.
                            If Math.Sign(Sign) = 1 Then
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                            Else
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                            End If
                            'CC
                            item.Properties("FinancialDocumentItem_AmountCC").Value = Balance
                            ' The amount keeps its sign, while the display column holds only the
                            ' magnitude.
                            item.Properties("FinancialDocumentItem_AmountDisplayCC").Value = Math.Abs(Balance)
                            'BC
                            If isCredit Then
                                ' When the signs agree, the BC difference rides on this same item.
                                ' Otherwise it is posted by the separate BC-only pair below.
                                item.Properties("FinancialDocumentItem_AmountBC").Value = BalanceBCRateDiff
                                item.Properties("FinancialDocumentItem_AmountDisplayBC").Value = Math.Abs(BalanceBCRateDiff)
                            End If

                            item.Properties("FinancialDocumentItem_CC_Currency_ID").Value = CompanyCurrencyId
                            item.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = CompanyExchangeRate


                            ' This item gets a FAC currency and rate but no FAC amount is set.
                            item.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = NewCurrency
                            item.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = BCRate

                            item.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = InputRate

                            ' Each item is validated before it is queued. A validation exception
                            ' aborts before DBS.Execute, and a string Mark on it is mapped to a
                            ' message in the catch below.
                            AccountingEntryValidator.AssertAccountingEntryIsValid(item)
                            item.SaveAndCloseToDBScript(DBS)

                            '-- 1:1 entry
                            item = CreateItem(Constants.Finance.Objects.AccountingEntryRateDifference.Guid, False)
                            item.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = ID
                            item.Properties("FinancialDocumentItem_Currency_ID").Value = NewCurrency
                            item.Properties("FinancialDocumentItem_CurrencyRate").Value = BCRate
                            item.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = ExchangeRateDifferenceFinancialAccountId
                            item.Properties("FinancialDocumentItem_FinancialAccountSign").Value = ExchangeRateDifferenceFinancialAccountSign

                            ' The offsetting item on the exchange-difference account takes the
                            ' opposite sign, so the two items balance.
                            Sign *= -1
                            item.Properties("FinancialDocumentItem_Sign").Value = Sign

                            If Math.Sign(Sign) = 1 Then
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                            Else
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                            End If

                            'CC
                            Dim AmountCC As Decimal = Math.Abs(Balance) * Sign * ExchangeRateDifferenceFinancialAccountSign
                            ' Example: Balance 50 and account sign 1 give Sign -1 after the flip.
                            ' If the difference account's sign is 1, AmountCC is -50, the mirror
                            ' of +50. If its sign is -1, AmountCC is +50.
                            item.Properties("FinancialDocumentItem_AmountCC").Value = AmountCC
                            item.Properties("FinancialDocumentItem_AmountDisplayCC").Value = Math.Abs(AmountCC)
                            'BC
                            If isCredit Then
                                Dim AmountBC As Decimal = Math.Abs(BalanceBCRateDiff) * Sign * ExchangeRateDifferenceFinancialAccountSign
                                item.Properties("FinancialDocumentItem_AmountBC").Value = AmountBC
                                item.Properties("FinancialDocumentItem_AmountDisplayBC").Value = Math.Abs(AmountBC)
                            End If
                            item.Properties("FinancialDocumentItem_CC_Currency_ID").Value = CompanyCurrencyId
                            item.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = CompanyExchangeRate

                            ' This counter item's FAC is expressed in the company currency at the
                            ' company rate, so its FAC amount equals its CC amount.
                            item.Properties("FinancialDocumentItem_AmountFAC").Value = AmountCC
                            item.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = Math.Abs(AmountCC)
                            item.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = CompanyCurrencyId
                            item.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = CompanyExchangeRate

                            item.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = InputRate
                            AccountingEntryValidator.AssertAccountingEntryIsValid(item)
                            item.SaveAndCloseToDBScript(DBS)
                        End If

                        ' The BC-only pair is written when a BC difference exists that the CC pair
                        ' did not carry: either Balance is zero, or the signs differ. For example,
                        ' Balance 50 with a BC difference of -20 produces four items in total.
                        If BalanceBCRateDiff AndAlso Not isCredit Then ' 1:1

                            Dim item As BusinessItem = CreateItem(Constants.Finance.Objects.AccountingEntryRateDifference.Guid, False)
                            item.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = ID
                            item.Properties("FinancialDocumentItem_Currency_ID").Value = NewCurrency
                            item.Properties("FinancialDocumentItem_CurrencyRate").Value = BCRate
                            item.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = FaID
                            item.Properties("FinancialDocumentItem_FinancialAccountSign").Value = FaSign

                            ' The sign here comes from the BC difference, not the CC Balance, and
                            ' this pair sets no CC amount.
                            Dim Sign As Decimal = Math.Sign(BalanceBCRateDiff) * FaSign
                            item.Properties("FinancialDocumentItem_Sign").Value = Sign

                            If Math.Sign(Sign) = 1 Then
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                            Else
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                            End If

                            'BC
                            item.Properties("FinancialDocumentItem_AmountBC").Value = BalanceBCRateDiff
                            item.Properties("FinancialDocumentItem_AmountDisplayBC").Value = Math.Abs(BalanceBCRateDiff)

                            ' The CC currency and rate are still stamped, although this item
                            ' carries no CC amount.
                            item.Properties("FinancialDocumentItem_CC_Currency_ID").Value = CompanyCurrencyId
                            item.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = CompanyExchangeRate

                            item.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = NewCurrency
                            item.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = BCRate

                            item.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = InputRate

                            AccountingEntryValidator.AssertAccountingEntryIsValid(item)
                            item.SaveAndCloseToDBScript(DBS)

                            '-- 1:1 entry
                            item = CreateItem(Constants.Finance.Objects.AccountingEntryRateDifference.Guid, False)
                            item.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = ID
                            item.Properties("FinancialDocumentItem_Currency_ID").Value = NewCurrency
                            item.Properties("FinancialDocumentItem_CurrencyRate").Value = BCRate
                            item.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = ExchangeRateDifferenceFinancialAccountId
                            item.Properties("FinancialDocumentItem_FinancialAccountSign").Value = ExchangeRateDifferenceFinancialAccountSign

                            Sign *= -1
                            item.Properties("FinancialDocumentItem_Sign").Value = Sign

                            If Math.Sign(Sign) = 1 Then
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                            Else
                                item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                            End If

                            'BC
                            Dim AmountBC As Decimal = Math.Abs(BalanceBCRateDiff) * Sign * ExchangeRateDifferenceFinancialAccountSign
                            item.Properties("FinancialDocumentItem_AmountBC").Value = AmountBC
                            item.Properties("FinancialDocumentItem_AmountDisplayBC").Value = Math.Abs(AmountBC)

                            item.Properties("FinancialDocumentItem_CC_Currency_ID").Value = CompanyCurrencyId
                            item.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = CompanyExchangeRate

                            ' The counter item's FAC is in the base currency at rate 1, so its FAC
                            ' amount equals its BC amount.
                            item.Properties("FinancialDocumentItem_AmountFAC").Value = AmountBC
                            item.Properties("FinancialDocumentItem_AmountDisplayFAC").Value = Math.Abs(AmountBC)
                            item.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = cc.BaseCurrency.Id
                            item.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = 1

                            item.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = InputRate

                            AccountingEntryValidator.AssertAccountingEntryIsValid(item)
                            item.SaveAndCloseToDBScript(DBS)

                        End If
                    Next

                    ' Only here do the queued deletes and inserts run and commit.
                    ProgressBarText = GetCaptionByKey("DBScriptUpdateDatabase")
                    'update Database 
                    DBS.Execute()
                End Using

            Catch ex As PelriVexException When TypeOf ex.Mark Is String
                ' Exceptions whose Mark is a string are mapped to messages. Marks other than these
                ' two show nothing.
                Select Case CStr(ex.Mark)
                    Case "FinancialAccounts"
                        MsgBox("ErrorFinancialAccount", "Prime", MessageBoxStyle.Critical)
                    Case "DocumentDate"
                        MsgBox("ErrorDocumentDate", "Prime", MessageBoxStyle.Critical)
                End Select
            Catch ex As BW2Browser.BusinessObjects.BW2DataException
                ' Data exceptions go to the document's own handler. Any other exception shows its
                ' message.
                OnDataException(ex, False)
            Catch ex As Exception
                MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical)
            Finally
                ' Resetting in Finally restores normal, non-silent saving and the UI state even
                ' after a failure.
                Silent = False
                ProgressBarVisible = False
                Application.EndHourglass()
            End Try
        End Sub
#End Region
    End Class
End Namespace
