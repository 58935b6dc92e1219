' Reads accounting-period boundary dates and account balances from the financial document tables
' with SQL, and builds rounding correction items for posted documents whose signed item sums do
' not come to zero. The shared date helpers feed the balance methods: GetDateStartAccountingPeriod
' gives the inclusive lower bound that each balance sum starts from. A click on a form button goes
' to CreateRoundingCorrectionAccountingEntries. That method finds the unbalanced documents and
' calls CreateRoundingEntries once per document. CreateRoundingEntries calls CreateRoundingEntry
' for the "BC" amounts and, when needed, for the "CC" amounts. Every item goes into one shared
' DBScript, which is executed once at the end. The class also sets the recycle-bin state, disables
' the toolbar for deleted documents, and fills the booking-text lists.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Toolbars
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.ObjectModel
Imports Nortavex.Business
Imports Nortavex.Business.Extensions
Imports Nortavex.Business.Taxes

Namespace Financials

    Public Class FinancialsBase
        Inherits BusinessSuite.BusinessSuiteBase

        ''' <summary>
        ''' Returns the latest date of a posted document of the resolved business-object type for
        ''' the company. With dt, only documents dated on or before dt are considered. The balance
        ''' methods use this date as the inclusive start of the period they sum. Any failure returns
        ''' today's date.
        ''' </summary>
        Public Shared Function GetDateStartAccountingPeriod(CompanyID As Long, Optional dt As Date = #12:00:00 AM#) As Date
            Try
                ' Both IDs are looked up by GUID on every call, and the other period methods
                ' repeat the same lookups.
                Dim FinancialDocumentID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("e35e0fb9-e48e-459d-8bf9-e26080229e18")
                Dim PostedID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")
                ' The subquery leaves out documents that another document of the same company and
                ' type names as its source. Its IS NULL filter is needed because NOT IN against a
                ' list that contains a NULL matches no row at all.
                Dim strSQL As String = "SELECT MAX(FinancialDocument_Date) FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_BOID=" & FinancialDocumentID & " AND FinancialDocument_Status_Dimension_ID=" & PostedID & " AND NOT FinancialDocument_ID IN (SELECT FinancialDocument_Source_FinancialDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_BOID=" & FinancialDocumentID & " AND NOT FinancialDocument_Source_FinancialDocument_ID IS NULL)"
                ' The default parameter value means "no limit", so leaving dt out gives the latest
                ' qualifying document overall.
                If dt <> #12:00:00 AM# Then
                    ' This bound is inclusive (<=), while the balance queries close their ranges
                    ' with an exclusive <.
                    strSQL = strSQL & " AND FinancialDocument_Date <=" & BusinessProperty.GetTimeStamp(dt, DateFormat.ShortDate)
                End If
                Return BW2Browser.Portal.CurrentInstance.GetSQLValue(strSQL)
            Catch ex As Exception
                Return Date.Today
            End Try
        End Function

        ''' <summary>
        ''' Returns the earliest date among posted documents whose accounting-period status is the
        ''' resolved in-process ID, excluding source documents as above. Returns today on failure.
        ''' </summary>
        Public Shared Function GetDateStartAccountingPeriodInProcess(CompanyID As Long) As Date
            Try
                Dim FinancialDocumentID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("e35e0fb9-e48e-459d-8bf9-e26080229e18")
                Dim PostedID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")
                Dim inProcessID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("7bdec371-6819-48c2-8433-38395ad78e5d")
                Dim strSQL As String = "SELECT MIN(FinancialDocument_Date) FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_BOID=" & FinancialDocumentID & " AND FinancialDocument_Status_Dimension_ID=" & PostedID & " AND FinancialDocument_AccountingPeriod_Status_Dimension_ID=" & inProcessID & " AND NOT FinancialDocument_ID IN (SELECT FinancialDocument_Source_FinancialDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_BOID=" & FinancialDocumentID & " AND NOT FinancialDocument_Source_FinancialDocument_ID IS NULL)"
                Return BW2Browser.Portal.CurrentInstance.GetSQLValue(strSQL)
            Catch ex As Exception
                Return Date.Today
            End Try
        End Function

        ''' <summary>
        ''' Returns the latest end date (FinancialDocument_DateEnd) of posted, non-source documents,
        ''' or today if anything fails.
        ''' </summary>
        Public Shared Function GetDateEndAccountingPeriod(CompanyID As Long) As Date
            Try
                Dim FinancialDocumentID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("e35e0fb9-e48e-459d-8bf9-e26080229e18")
                Dim PostedID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")
                Dim strSQL As String = "SELECT MAX(FinancialDocument_DateEnd) FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_BOID=" & FinancialDocumentID & " AND FinancialDocument_Status_Dimension_ID=" & PostedID & " AND NOT FinancialDocument_ID IN (SELECT FinancialDocument_Source_FinancialDocument_ID FROM terpFinancialDocuments WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocument_BOID=" & FinancialDocumentID & " AND NOT FinancialDocument_Source_FinancialDocument_ID IS NULL)"
                Return BW2Browser.Portal.CurrentInstance.GetSQLValue(strSQL)
            Catch ex As Exception
                Return Date.Today
            End Try
        End Function

        ''' <summary>
        ''' Sums the Postfix amount column per account for posted documents dated from the period
        ''' start up to DatePer. It returns a Hashtable keyed by account ID (Long) with Decimal
        ''' balances. Accounts without matching items get no key. CompanyID 0 or any error returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetFinancialAccountBalances(CompanyID As Long, AccountCodeFrom As String, AccountCodeTo As String, Optional DatePer As Date = #12:00:00 AM#, Optional Postfix As String = "BC") As Hashtable
            Try
                If CompanyID = 0 Then
                    Return Nothing
                End If
                Dim sAccountCodeFrom As String
                ' Quotes are doubled because the codes go inside SQL string literals. An empty
                ' bound is replaced by a fixed low or high code so that the range stays open on
                ' that side.
                If AccountCodeFrom = "" Then sAccountCodeFrom = "0" Else sAccountCodeFrom = AccountCodeFrom.Replace("'", "''")
                Dim sAccountCodeTo As String
                If AccountCodeTo = "" Then sAccountCodeTo = "999999999" Else sAccountCodeTo = AccountCodeTo.Replace("'", "''")
                ' The period start is found relative to DatePer. Without DatePer it is the latest
                ' qualifying document date overall.
                Dim swg_date As String = BusinessProperty.GetTimeStamp(GetDateStartAccountingPeriod(CompanyID, DatePer), DateFormat.ShortDate)
                Dim PostedID As Long = BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")
                ' Postfix becomes part of the column name, for example "BC" selects
                ' FinancialDocumentItem_AmountBC. The [{DateTo}] marker is replaced just below.
                Dim strSQL As String = "SELECT SUM(FinancialDocumentItem_Amount" & Postfix & ") AS Balance, FinancialDocumentItem_FinancialAccount_ID FROM terpFinancialDocumentsItems INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocumentItem_FinancialAccount_ID IN (SELECT FinancialAccount_ID FROM terpFinancialAccounts WHERE FinancialAccount_Code BETWEEN '" & sAccountCodeFrom & "' AND '" & sAccountCodeTo & "') AND FinancialDocument_Status_Dimension_ID=" & PostedID & " AND FinancialDocument_Date >=" & swg_date & " [{DateTo}] GROUP BY FinancialDocumentItem_FinancialAccount_ID"
                If DatePer = #12:00:00 AM# Then
                    strSQL = strSQL.Replace(" [{DateTo}]", "")
                Else
                    ' The upper bound is exclusive, so items dated on DatePer itself are left out,
                    ' while items dated on the period start are counted.
                    strSQL = strSQL.Replace(" [{DateTo}]", " AND FinancialDocument_Date < " & BusinessProperty.GetTimeStamp(DatePer, DateFormat.ShortDate))
                End If
                Dim Tab As Table
                Tab = BW2Browser.Portal.CurrentInstance.GetTable(strSQL)
                Dim hsh As New Hashtable
                For i As Integer = 0 To Tab.RowCount - 1
                    ' GROUP BY gives one row per account, so no key is written twice.
                    hsh(CLng(Tab.GetValue(i, "FinancialDocumentItem_FinancialAccount_ID"))) = CDec(Tab.GetValue(i, "Balance"))
                Next
                Return hsh
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Passes the company, account, the period start found for DateTo, and DateTo itself
        ''' (possibly the default value) to the balance calculation service, and returns its "BC"
        ''' result. Any exception gives 0.
        ''' </summary>
        Public Shared Function GetFinancialAccountBalance(CompanyID As Long, FinancialAccountID As Long, Optional DateTo As Date = #12:00:00 AM#) As Decimal
            Try

                Dim lowerBoundAccountingPeriod = GetDateStartAccountingPeriod(CompanyID, DateTo)

                Return Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.GeneralLedger.IFinancialAccountBalanceCalculationService)() _
                .GetFinancialAccountBalanceBC(CompanyID, FinancialAccountID, lowerBoundAccountingPeriod, DateTo)

            Catch ex As Exception
                Return 0.0@
            End Try
        End Function

        ''' <summary>
        ''' Balance of one account in the Postfix column, counting posted documents plus document
        ''' fdID even if it is not posted, and skipping document sfdID. fdiID is a comma-separated
        ''' list of item IDs placed as-is inside IN (...); those items and any items related to them
        ''' are excluded. A zero company or account returns 0, and so does any error.
        ''' </summary>
        Protected Function GetFinancialAccountBalance(CompanyID As Long, FinancialAccountID As Long, fdID As Long, sfdID As Long, fdiID As String, Optional DateTo As Date = #12:00:00 AM#, Optional Postfix As String = "BC") As Decimal
            Try
                If CompanyID = 0 OrElse FinancialAccountID = 0 Then
                    Return 0
                End If
                Dim PostedID As Long = Portal.GetItemIDbyGUID("430af064-8fd8-41da-8d73-d327af625986")
                Dim swg_date As String = BusinessProperty.GetTimeStamp(GetDateStartAccountingPeriod(CompanyID, DateTo), DateFormat.ShortDate)
                ' COALESCE turns an empty sum into 0. The IS NULL test keeps unrelated items,
                ' because NOT IN on a NULL related ID would otherwise drop them.
                Dim strSQL As String = "SELECT COALESCE(SUM(FinancialDocumentItem_Amount" & Postfix & "),0) FROM terpFinancialDocumentsItems INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID WHERE FinancialDocument_Company_ID=" & CompanyID & " AND FinancialDocumentItem_FinancialAccount_ID=" & FinancialAccountID & " AND (FinancialDocument_Status_Dimension_ID=" & PostedID & " OR FinancialDocument_ID=" & fdID & ") AND NOT FinancialDocument_ID=" & sfdID & " AND NOT FinancialDocumentItem_ID IN (" & fdiID & ") AND (FinancialDocumentItem_Related_FinancialDocumentItem_ID IS NULL OR NOT FinancialDocumentItem_Related_FinancialDocumentItem_ID IN (" & fdiID & ")) AND FinancialDocument_Date >=" & swg_date
                If DateTo <> #12:00:00 AM# Then
                    ' The end is exclusive here too; without DateTo the sum runs open-ended from
                    ' the period start.
                    strSQL = strSQL & " AND FinancialDocument_Date < " & BusinessProperty.GetTimeStamp(DateTo, DateFormat.ShortDate)
                End If
                Return CDec(Portal.GetSQLValue(strSQL))
            Catch ex As Exception
                Return 0.0@
            End Try
        End Function

        ''' <summary>
        ''' Creates the "BC" rounding item and then, only when the company currency is not the base
        ''' currency, the "CC" item. An empty result means success: CreateRoundingEntry returns
        ''' Nothing, and in VB Nothing compares equal to "". On failure the returned text is thrown
        ''' as a caption key when SuppressSubRequests is set; otherwise it is shown and False is
        ''' returned, and the "CC" step is not attempted.
        ''' </summary>
        Public Function CreateRoundingEntries(CompCurrID As Long, dbs As DBScript, Optional ItemID As Long = 0, Optional fdGUID As String = "", Optional sumBC As Decimal = 0D, Optional sumCC As Decimal = 0D, Optional DocCurrID As Long = 0, Optional CompanyID As Long = 0, Optional DocumentDate As Date = #12:00:00 AM#) As Boolean
            Dim ret As String
            ret = CreateRoundingEntry(CompCurrID, dbs, "BC", sumBC, DocCurrID, ItemID, fdGUID, CompanyID, DocumentDate)
            If ret <> "" Then
                If SuppressSubRequests Then
                    Throw New Exception(Me.GetCaptionByKey(ret))
                End If
                MsgBox(ret)
                Return False
            End If

            ' When the company currency is the base currency, the "BC" item already copies its
            ' amounts into the "CC" columns, so a second call would book the difference twice.
            If CurrencyCalculatorFactory.Instance.BaseCurrency.Id <> CompCurrID Then
                ret = CreateRoundingEntry(CompCurrID, dbs, "CC", sumCC, DocCurrID, ItemID, fdGUID, CompanyID, DocumentDate)
                If ret <> "" Then
                    If SuppressSubRequests Then
                        Throw New Exception(Me.GetCaptionByKey(ret))
                    End If
                    MsgBox(ret)
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Builds one rounding correction item for the column set pofx ("BC" or "CC",
        ''' case-insensitive) and saves it into dbs. Returns Nothing on success or when there is
        ''' nothing to book, and an error text otherwise. Any other pofx returns Nothing without
        ''' doing anything.
        ''' </summary>
        Protected Function CreateRoundingEntry(CompCurrID As Long, dbs As DBScript, pofx As String, amount As Decimal, currencyID As Long, Optional ItemID As Long = 0, Optional fdGUID As String = "", Optional CompanyID As Long = 0, Optional DocumentDate As Date = #12:00:00 AM#) As String

            If pofx = "" Then
                Return Nothing
            End If

            pofx = pofx.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
            Dim calc = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.ICurrencyCalculator)()
            Select Case pofx
                Case "BC"
                    Dim curr_id As Long = calc.BaseCurrency.Id
                Case "CC"

                Case Else
                    Return Nothing
            End Select

            Try

                Dim ABS_amount As Decimal = amount
                Dim ABS_currencyID As Long = currencyID

                ' With a document ID, a zero amount or currency is read from the document's own
                ' items: the sum of amount times account sign, and the highest item currency ID. A
                ' caller passing sumCC = 0 therefore triggers this requery; if it also yields 0,
                ' no item is created.
                If Not ItemID = 0 Then
                    If amount = 0 OrElse currencyID = 0 Then
                        ' get missing values
                        With GetTable("" _
 & vbCrLf & "SELECT SUM(FinancialDocumentItem_Amount" & pofx & "*FinancialDocumentItem_FinancialAccountSign) AS " & pofx & ", MAX(FinancialDocumentItem_Currency_ID) AS DocCurrID" _
 & vbCrLf & "FROM terpFinancialDocumentsItems" _
 & vbCrLf & "JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID" _
 & vbCrLf & "WHERE FinancialDocumentItem_FinancialDocument_ID=" & ItemID)
                            If amount = 0 Then
                                ABS_amount = CDec(.GetValue(0, pofx))
                            End If
                            If currencyID = 0 Then
                                ABS_currencyID = CLng(.GetValue(0, "DocCurrID"))
                            End If
                        End With
                    End If
                End If

                ' A zero imbalance creates nothing and the method returns Nothing.
                If Not ABS_amount = 0 Then


                    Dim ci = CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntryRoundingCorrection.Guid)

                    Dim bBaseAndCC As Boolean = False
                    ' In this case the item fills both its pofx columns and its CC columns with
                    ' the same values.
                    If calc.BaseCurrency.Id = CompCurrID Then
                        bBaseAndCC = True
                    End If
                    ci.Properties("FinancialDocumentItem_CancellationSign").Value = 1D
                    ' The display amount is always positive; the sign goes only into the Amount
                    ' column.
                    ci.Properties("FinancialDocumentItem_AmountDisplay" & pofx).Value = Math.Abs(ABS_amount)
                    If bBaseAndCC Then
                        ci.Properties("FinancialDocumentItem_AmountDisplayCC").Value = ci.Properties("FinancialDocumentItem_AmountDisplay" & pofx).Value
                    End If

                    ' The correction account comes from the currency's cached record. When it is
                    ' missing, a caption key is returned, which CreateRoundingEntries passes to
                    ' GetCaptionByKey.
                    Dim idFinanAcc As Long = Portal.Cache.GetItemID(ABS_currencyID, "[{Currency_Correction_FinancialAccount_ID}]")
                    If idFinanAcc = 0 Then
                        Return "NoCorrectionAccountOnCurrency"
                    End If

                    ci.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = idFinanAcc
                    Dim idTypeFinAcc As Long = Portal.Cache.GetItemID(idFinanAcc, "[{FinancialAccount_Type_Dimension_ID}]")
                    ' The account sign is read from the account type's dimension, the same lookup
                    ' GetFinancialAccountSign uses.
                    Dim FinAccSign As Decimal = Portal.Cache.GetItemDecimal(idTypeFinAcc, "[{Dimension_CustomMoney01}]")
                    ci.Properties("FinancialDocumentItem_FinancialAccountSign").ManagedValue = FinAccSign
                    ' This amount cancels the imbalance. Example: an imbalance of 0.03 with sign 1
                    ' gives -0.03, which adds -0.03 × 1. With sign -1 it gives 0.03, which adds
                    ' 0.03 × -1. Either way the document's signed sum becomes zero.
                    Dim ci_Amount As Decimal = ABS_amount * -1 * FinAccSign
                    ci.Properties("FinancialDocumentItem_Amount" & pofx).Value = ci_Amount
                    If bBaseAndCC Then
                        ci.Properties("FinancialDocumentItem_AmountCC").Value = ci_Amount
                    End If
                    ' Example: -0.03 with sign 1 gives -1, so the else branch is taken. A positive
                    ' value selects the GUID that ASGuids.CreditSide holds, and a zero or negative
                    ' value selects the DebitSide GUID.
                    Dim cisign As Decimal = Math.Sign(ci_Amount) * FinAccSign
                    ci.Properties("FinancialDocumentItem_Sign").Value = cisign
                    If Math.Sign(cisign) = 1 Then
                        ci.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                    Else
                        ci.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                    End If

                    ' Missing company or date falls back to the current object's own document
                    ' properties. The batch caller passes both from each row.
                    If CompanyID = 0 Then CompanyID = CLng(Properties("FinancialDocument_Company_ID").Value)
                    If DocumentDate = #12:00:00 AM# Then DocumentDate = CDate(Properties("FinancialDocument_Date").Value)

                    ci.Properties("FinancialDocumentItem_CC_Currency_ID").Value = CompCurrID
                    ' CC rate is the exchange rate of the company's currency for that company and
                    ' document date.
                    ci.Properties("FinancialDocumentItem_CC_CurrencyRate").Value = calc.GetExchangeRate(calc.GetCompanyCurrency(CompanyID).Id, CompanyID, DocumentDate)

                    Dim idCurrFinAcc As Long = Portal.Cache.GetItemID(idFinanAcc, "[{FinancialAccount_Currency_ID}]")

                    ' The correction account must be kept in the document currency. A mismatch
                    ' throws, and the Catch below turns it into the returned message.
                    If idCurrFinAcc <> ABS_currencyID Then
                        Throw New BW2CancelledException(String.Format(
                            "Rounding entries require a valid currency of the currency rounding correction account. Expected [{0}], actual [{1}].",
                            If(ABS_currencyID <> 0, calc.GetCurrency(ABS_currencyID).Code, "0"),
                            If(idCurrFinAcc <> 0, calc.GetCurrency(idCurrFinAcc).Code, "0")
                            ), Nothing)
                    End If

                    ci.Properties("FinancialDocumentItem_FAC_Currency_ID").Value = idCurrFinAcc
                    ci.Properties("FinancialDocumentItem_FAC_CurrencyRate").Value = calc.GetExchangeRate(idCurrFinAcc, CompanyID, DocumentDate)

                    ci.Properties("FinancialDocumentItem_Currency_ID").Value = ABS_currencyID
                    ci.Properties("FinancialDocumentItem_CurrencyRate").Value = calc.GetExchangeRate(ABS_currencyID, CompanyID, DocumentDate)
                    ' A runtime input rate on the current object takes precedence over the
                    ' computed cross rate between the document and company currencies.
                    If Properties.Exists("Runtime_Input_CurrencyRate") Then
                        ci.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = CDec(Properties("Runtime_Input_CurrencyRate").Value)
                    Else
                        ci.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = calc.GetCrossRate(ABS_currencyID, CompCurrID, CompanyID, DocumentDate)
                    End If

                    ' Without a numeric document ID, the item is linked through a ResolveID built
                    ' from fdGUID.
                    If ItemID = 0 Then
                        ci.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(New ItemUniqueId(fdGUID))
                    Else
                        ci.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = ItemID
                    End If

                    ' guard
                    AccountingEntryValidator.AssertAccountingEntryIsValid(ci)

                    ' The item is only added to the script; nothing reaches the database until the
                    ' caller executes dbs.
                    ci.SaveAndCloseToDBScript(dbs, False)
                End If

            Catch ex As Exception
                ' Every failure, including the validator and the currency check, is reported to
                ' the caller through its message.
                Return ex.Message
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Runs the unbalanced-document query, writes the table's text to a timestamped file in the
        ''' temp folder, and opens Explorer with that file selected.
        ''' </summary>
        Private Sub ShowRoundingCorrections()
            Dim sw As System.IO.StreamWriter
            Dim PathToFile As String
            Try
                ' Dots, colons and slashes from the culture's general date format are replaced so the
                ' timestamp can form part of a file name.
                PathToFile = Portal.TempPath & "LogCreateRoundingEntries-" & DateTime.Now.ToString("G").Replace(".", "-").Replace(":", "-").Replace("/", "-") & ".txt"
                sw = IO.File.CreateText(PathToFile)
                Dim sSQL As String = "SELECT SumBC, SumCC, DocCurrID, FinancialDocument_Cancellation, FinancialDocument_ID, FinancialDocument_Number,FinancialDocument_Company_ID FROM "
                sSQL = sSQL & "(SELECT FinancialDocumentItem_FinancialDocument_ID, SUM(FinancialDocumentItem_AmountBC*FinancialDocumentItem_FinancialAccountSign) AS SumBC, SUM(FinancialDocumentItem_AmountCC*FinancialDocumentItem_FinancialAccountSign) AS SumCC, MAX(FinancialDocumentItem_Currency_ID) AS DocCurrID FROM terpFinancialDocumentsItems "
                ' MAX ignores NULLs, so this keeps only documents where none of the items has a
                ' financial transfer ID.
                sSQL = sSQL & "GROUP BY FinancialDocumentItem_FinancialDocument_ID HAVING MAX(FinancialDocumentItem_FinancialTransfer_ID) IS NULL) AS tfdi "
                sSQL = sSQL & "INNER JOIN terpFinancialDocuments ON tfdi.FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID AND FinancialDocument_Status_Dimension_ID=[{GetItemIDByGuid(430af064-8fd8-41da-8d73-d327af625986)}] "
                ' Only documents whose signed "BC" or "CC" sum is not zero, and which fall in the
                ' accounting period template, are listed.
                sSQL = sSQL & "WHERE (SumBC <> 0 OR SumCC <> 0) AND [{SQLTemplate.FinancialDocument.WhereInAccountingPeriod}] ORDER BY FinancialDocument_Number"

                Dim tbl As Table = GetTable(sSQL)
                sw.WriteLine(tbl.ToString)
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            Finally
                If Not sw Is Nothing Then
                    sw.Close()
                End If
                Dim fileInfo As New IO.FileInfo(PathToFile)
                ' The call sits in Finally, so Explorer is opened even after an error has been
                ' logged.
                Shell("Explorer.exe /e,/root,""" & fileInfo.DirectoryName & """,/select,""" & fileInfo.FullName & """", AppWinStyle.NormalFocus)
            End Try
        End Sub

        ''' <summary>
        ''' Books rounding corrections for every unbalanced posted document into one transactional
        ''' script.
        ''' </summary>
        Private Sub CreateRoundingCorrectionAccountingEntries()
            Try
                Using dbs = Portal.CreateTransactionalDBScript()

                    ' Same query as ShowRoundingCorrections, with the document date added so that
                    ' exchange rates can be looked up per document.
                    Dim sSQL As String = "SELECT SumBC, SumCC, DocCurrID, FinancialDocument_Cancellation, FinancialDocument_ID, FinancialDocument_Number,FinancialDocument_Company_ID, FinancialDocument_Date FROM "
                    sSQL = sSQL & "(SELECT FinancialDocumentItem_FinancialDocument_ID, SUM(FinancialDocumentItem_AmountBC*FinancialDocumentItem_FinancialAccountSign) AS SumBC, SUM(FinancialDocumentItem_AmountCC*FinancialDocumentItem_FinancialAccountSign) AS SumCC, MAX(FinancialDocumentItem_Currency_ID) AS DocCurrID FROM terpFinancialDocumentsItems "
                    sSQL = sSQL & "GROUP BY FinancialDocumentItem_FinancialDocument_ID HAVING MAX(FinancialDocumentItem_FinancialTransfer_ID) IS NULL) AS tfdi "
                    sSQL = sSQL & "INNER JOIN terpFinancialDocuments ON tfdi.FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID AND FinancialDocument_Status_Dimension_ID=[{GetItemIDByGuid(430af064-8fd8-41da-8d73-d327af625986)}]"
                    sSQL = sSQL & "WHERE (SumBC <> 0 OR SumCC <> 0) AND [{SQLTemplate.FinancialDocument.WhereInAccountingPeriod}] ORDER BY FinancialDocument_Number"

                    Dim tbl As Table = GetTable(sSQL)

                    For i As Integer = 0 To tbl.RowCount - 1

                        Dim CompanyID = CLng(tbl.GetValue(i, "FinancialDocument_Company_ID"))

                        ' Each row's company currency decides inside CreateRoundingEntries whether
                        ' a "CC" item is needed.
                        Dim CompCurrID = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(CompanyID).Id
                        Dim sumBC As Decimal = CDec(tbl.GetValue(i, "SumBC"))
                        Dim sumCC As Decimal = CDec(tbl.GetValue(i, "SumCC"))
                        Dim DocCurrID As Long = CLng(tbl.GetValue(i, "DocCurrID"))
                        Dim FinancialDocumentID As Long = CLng(tbl.GetValue(i, "FinancialDocument_ID"))

                        If tbl.GetValueAsBoolean(i, "FinancialDocument_Cancellation") Then
                            Throw New InvalidOperationException("Creating rounding correction entries: cancellation financial documents are not supported")
                        End If

                        ' Company and document date are taken from each document for the
                        ' exchange rates. A failing document shows its message and the loop goes
                        ' on with the next.
                        CreateRoundingEntries(CompCurrID, dbs, FinancialDocumentID, "", sumBC, sumCC, DocCurrID, CompanyID, CDate(tbl.GetValue(i, "FinancialDocument_Date")))

                    Next

                    ' Executed once after the loop, so all entries are written together. An
                    ' exception anywhere earlier, including the cancellation check, leaves the
                    ' script unexecuted; it is logged and shown to the user.
                    dbs.Execute()

                End Using
            Catch ex As Exception
                ' Logged first and then shown, so the failure is both recorded and visible to the
                ' user.
                Portal.Trace.Log(ex, Me)
                MsgBox(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' GUID constants for the two accounting sides; CreateRoundingEntry uses the same values
        ''' written out literally.
        ''' </summary>
        Public Class ASGuids
            Public Const DebitSide As String = "b671e898-f6eb-43e4-ba29-dc21b21340d0"
            Public Const CreditSide As String = "6224a7b7-44fb-4b6d-8608-f0e71165abe5"
        End Class

        Protected Property TaxCalculator As ITaxCalculator

        ''' <summary>
        ''' The base handler runs first; then only Click events on the two named buttons are handled
        ''' here.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If e.Name = "Click" Then
                Select Case sender.Name
                    Case "ButtonCreateRoundingCorrectionAccountingEntries"
                        CreateRoundingCorrectionAccountingEntries()
                    Case "ButtonShowRoundingCorrections"
                        ShowRoundingCorrections()
                End Select
            End If
        End Sub

        ''' <summary>
        ''' A document counts as deleted when its status equals the deleted-status ID. The object's
        ''' own status property wins over its parent's, and False is returned when neither has one.
        ''' </summary>
        Public Overrides Function IsDeletedToRecycleBin() As Boolean
            If Properties.Exists("FinancialDocument_Status_Dimension_ID") Then
                Return Properties("FinancialDocument_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id
            End If
            If Parent.Properties.Exists("FinancialDocument_Status_Dimension_ID") Then
                Return Parent.Properties("FinancialDocument_Status_Dimension_ID").ValueAsInt64 = Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id
            End If
            Return False
        End Function

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            ' The toolbar is disabled only after the base class has filled it, so deleted
            ' documents show it but cannot use it.
            If IsDeletedToRecycleBin() Then
                Host.ToolBar.Enabled = False
            End If
        End Sub

        ''' <summary>
        ''' Offers standard booking texts on the "_Text" property. For a single document the texts
        ''' come from the runtime debit and credit accounts, and both must be set. Otherwise they
        ''' come from the item's account. The async service call is waited on with Result. A failure
        ''' is logged and leaves the text list empty.
        ''' </summary>
        Protected Overridable Sub FillBookingText(ForSingleDocument As Boolean)
            Dim bpRef As BusinessProperty = Me.FindProperty("_Text")
            If bpRef IsNot Nothing Then
                Dim stdTexts As IEnumerable(Of String) = Enumerable.Empty(Of String)()

                Try
                    'Get standard texts.
                    Dim svc = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IFinancialDocumentTextService)()
                    If ForSingleDocument Then
                        Dim idDebitAccount = Me.Properties("Runtime_Debit_FinancialAccount_ID").ValueAsInt64
                        Dim idCreditAccount = Me.Properties("Runtime_Credit_FinancialAccount_ID").ValueAsInt64
                        If (idDebitAccount <> 0 AndAlso idCreditAccount <> 0) Then
                            stdTexts = svc.GetTextsAsync(idDebitAccount, idCreditAccount).Result().ToList()
                        End If
                    Else
                        Dim idRequestedAccount = Me.Properties("FinancialDocumentItem_FinancialAccount_ID").ValueAsInt64
                        If (idRequestedAccount <> 0) Then
                            stdTexts = svc.GetTextsAsync(idRequestedAccount).Result().ToList()
                        End If
                    End If
                Catch ex As Exception
                    Portal.Trace.Log(ex, "Failed to load standard texts", Me)
                End Try

                'Set list items.
                Dim lis As ListItems = Nothing
                ' With no texts, lis stays Nothing, which clears any earlier list on the property.
                If stdTexts.Any() Then
                    lis = New ListItems()
                    For Each s In stdTexts
                        lis.Add(s, s)
                    Next
                End If
                bpRef.ListItems = lis

                'If there is only 1 text, pre-select it.
                If stdTexts.Count = 1 Then
                    bpRef.Value = stdTexts.FirstOrDefault()
                End If

                'Set property to drop down.
                Dim ic = DirectCast(bpRef.FindControl(), BW2Browser.Controls.InputControl)    'Note: Control may not be initialized yet.
                If ic IsNot Nothing Then
                    ' The drop-down is switched on only when a list was set.
                    ic.ListAsDropDown = lis IsNot Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the sign stored on the account type's dimension. Account ID 0 returns 1.
        ''' </summary>
        Protected Function GetFinancialAccountSign(faID As Long) As Decimal
            If faID = 0 Then
                Return 1D
            End If

            Dim idTypFinAcc As Long = Portal.Cache.GetItemID(faID, "[{FinancialAccount_Type_Dimension_ID}]")
            Dim FinAccSign = Portal.Cache.GetItemDecimal(idTypFinAcc, "[{Dimension_CustomMoney01}]")
            Return FinAccSign
        End Function

    End Class

End Namespace
