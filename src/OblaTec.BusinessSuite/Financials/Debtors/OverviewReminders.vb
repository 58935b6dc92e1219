' Lists debtor accounts that are due for a reminder and creates the sales reminder documents for
' the accounts the user selects. The result grid holds one row per account, company site and
' currency. The RefreshingData handler removes rows that fail the balance, dunning, interval and
' due-date rules. Selecting a row restricts the clearing grid to that same key and saves the
' choice in the user settings. The Remind menu walks the selected rows and, for each one, resolves
' the dunning, tax code and financial account. It groups the open documents into reminder
' documents and saves the headers and lines in one DB script per row, built by
' CreateSalesReminderDocument and CreateSalesReminderLine. The nested classes carry row snapshots
' and a dunning lookup, and server events invalidate both grids.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports Nortavex.BW2Client.Extensions
Imports System.Linq
Imports OblaTec.BW2Global
Imports Nortavex.Business
Imports Nortavex.Business.Taxes

Namespace Financials.Debtors

	Public Class OverviewReminders
        Inherits BusinessSuiteBase
        Implements OblaTec.BW2Browser.Controls.IMenuProvider


        ''' <summary>
        ''' Used by CreateSalesReminderLine to log a warning when a document has no dunning of its
        ''' own and the account's dunning is used instead.
        ''' </summary>
        Protected ts As New TraceSource("Business.Financials.Dunning")

        Private m_GotSetting As Boolean = False

        ''' <summary>
        ''' Result grid, assigned in OnLayout. GetMenus reads its current row, so the layout must
        ''' have run before menus are requested. WithEvents lets its selection changes raise
        ''' MenuChanged.
        ''' </summary>
        Private WithEvents m_TGAccounts As TreeGrid
        ''' <summary>
        ''' Raised after a refresh and on selection changes so the host asks GetMenus again and
        ''' shows or hides Remind.
        ''' </summary>
        Public Event MenuChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements OblaTec.BW2Browser.Controls.IMenuProvider.MenuChanged


        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' The keys added here must match GetSupportedMenuKeys, GetMenus and the Select Case in
            ' OnMenuItemClickInternal. The CustomData string places each entry in a ribbon group.
            Me.Menus.Add("Remind", "Remind", "table_refresh", "").CustomData("RibbonProperties") = "group=processing;groupText=Processing"
            Me.Menus.Add("AccountsToDunReport", "DebtorsToDunReport", "reporttemplate", "").CustomData("RibbonProperties") = "group=reportsmenu;groupText=Reports"
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Binds the WithEvents field so m_TreeGrid_SelectionChanged starts receiving the
            ' grid's SelectionChanged events.
            m_TGAccounts = Me.Host.Control("TreeGridSearchResult")
            ' The always-false restriction keeps the clearing grid empty until a result row is
            ' selected and the SelectionChanged handler replaces it.
            CType(Me.Host.Control("TGClearingPayment"), TreeGrid).SQLAdditionalRestrictions("REST") = "0=1"
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            ' Only left clicks trigger an action. Other buttons still reach the base handler
            ' above.
            If Button = Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    Case "Remind"
                        Remind()
                    Case "AccountsToDunReport"
                        ' Opens the report item for the fixed object GUID. It is created unsaved
                        ' and simply shown.
                        Dim bi As BusinessItem = CreateItem("e7044848-2e97-4cb2-98f1-abd5a393d2aa", False)
                        bi.Show()
                End Select
            End If
        End Sub
        ''' <summary>
        ''' Each selected row is handled in its own Try, so one failing account does not stop the
        ''' others. SomeReminderFailed records whether any row or the setup failed, and it picks the
        ''' single message shown in Finally.
        ''' </summary>
        Private Sub Remind()
            Dim SomeReminderFailed As Boolean = False
            Try
                ' Balanced by EndHourglass in Finally, so the cursor is restored even when an
                ' exception escapes the row loop.
                Application.Hourglass()
                Dim tg As TreeGrid = Me.Host.Control("TreeGridSearchResult")

                Dim t As Table = tg.InnerTable
                ' Loaded once before the loop and shared by every row. For each dunning it gives
                ' the default financial account, the default tax code and MaxOrder, the highest
                ' SalesReminder_Order among its levels.
                Dim SQLDunnings = "SELECT Dunning_ID, Dunning_FinancialAccount_ID, Dunning_TaxCode_ID, MaxOrder FROM terpDunnings LEFT JOIN (SELECT SalesReminder_Dunning_ID, MAX(SalesReminder_Order) AS MaxOrder FROM terpSalesReminders GROUP BY SalesReminder_Dunning_ID) tDunningOrders ON tDunningOrders.SalesReminder_Dunning_ID = Dunning_ID"
                Dim allDunnings As New DunningCollection(Portal.GetTableNoCacheUpdate(SQLDunnings))
                ' Every row is visited, but only rows with Rows.Selected set produce reminders, so
                ' several accounts can be reminded in one run.
                For i As Integer = 0 To t.RowCount - 1
                    If t.Rows.Selected(i) Then

                        Try

                            Dim accountId As Long = CLng(t.GetValue(i, "Account_ID"))
                            Dim companyId As Long = CLng(t.GetValue(i, "SalesDocument_Company_ID"))
                            Dim siteId As Long = CLng(t.GetValue(i, "SalesDocument_CompanySite_ID"))
                            Dim currencyId As Long = CLng(t.GetValue(i, "SalesDocument_Currency_ID"))
                            Dim taxCodeIdAccount As Long = CLng(t.GetValue(i, "Account_Sales_Taxcode_ID"))
                            Dim dunningId As Long = CLng(t.GetValue(i, "Account_Sales_Remind_Dimension_ID"))
                            ' Dunning precedence is the account setting, then the company setting,
                            ' then the registry default. Only when all three are 0 is this row
                            ' cancelled; other rows still run.
                            If dunningId = 0 Then
                                dunningId = Portal.Cache.GetItemID(companyId, "[{Company_Sales_Remind_Dimension_ID}]")
                                If dunningId = 0 Then
                                    dunningId = Nortavex.Business.Constants.Sales.Registry.DefaultReminderType.ValueId
                                    If dunningId = 0 Then
                                        Throw New BW2CancelledException(String.Format("Failed to determine dunning mode for account [{0}]", Portal.Cache.GetItemTextMedium(accountId)), Nothing)
                                    End If
                                End If
                            End If
                            ' GetById uses the dictionary indexer, which throws for an unknown
                            ' key. Checking here turns a dangling dunning id into a readable
                            ' cancellation for this row.
                            If Not allDunnings.Exists(dunningId) Then
                                Throw New BW2CancelledException(String.Format("Dunning mode for the account is not found cannot be resolved by id. Account [{0}], dunning id [{1}]", Portal.Cache.GetItemTextMedium(accountId), dunningId), Nothing)
                            End If
                            ' Selects the open debtor documents with a non-zero total for exactly
                            ' this account, site and currency. The bracketed templates are
                            ' expanded by ReplaceSQL below. The ids are Long, so concatenating
                            ' them yields plain numbers.
                            Dim SQL = "[{SQLTemplate.SalesDocuments.SelectSalesDocumentsStandard}]" &
                                " WHERE ([{SQLTemplate.SalesDocuments.WhereDebtorsRemindingGroup}]) AND ([{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}]) AND SalesDocument_AmountTotal <> 0" &
                                " AND SalesDocument_Account_ID=" & accountId &
                                " AND SalesDocument_CompanySite_ID=" & siteId &
                                " AND SalesDocument_Currency_ID=" & currencyId

                            ' With this registry flag, documents that are not yet due are left
                            ' out. Due dates are compared with the database server clock, and
                            ' documents without a due date are kept.
                            If Nortavex.Business.Constants.Sales.Registry.RemindOnlyIfDue.Value Then
                                SQL &= " AND (SalesDocument_DateDue IS NULL OR SalesDocument_DateDue <= GETDATE())"
                            End If
                            ' Ordering by date puts the reminder lines in chronological order. It
                            ' also means the reverse scan below finds the contact of the latest
                            ' document first.
                            SQL &= " ORDER BY SalesDocument_Date"

                            ' Both queries run in one call. The second returns the
                            ' company-specific override of the financial account and tax code for
                            ' this dunning, or no row when the company has none.
                            Dim tables = Portal.GetTables(New String() {
                                        ReplaceSQL(SQL, True, Nothing, False),
                                         "SELECT DunningCompany_FinancialAccount_ID, DunningCompany_Taxcode_ID" &
                                        " FROM terpDunningsCompanies" &
                                        " WHERE DunningCompany_Dunning_ID = " & dunningId &
                                        " AND DunningCompany_Company_ID = " & companyId
                                                                     })
                            ' The positions in tables match the order of the SQL array above.
                            Dim tbSalesDocumentsToRemind As Table = tables(0)
                            Dim tbFinancialAccountAndTaxCode As Table = tables(1)

                            ' An account row with no open documents is skipped silently. It
                            ' creates no reminder and does not count as a failure.
                            If tbSalesDocumentsToRemind.RowCount = 0 Then Continue For


                            ' can happen if the sales document in the list is credit refund
                            Dim contactId As Long
                            ' Takes the contact of the newest document that has one. If every row
                            ' has 0, contactId stays 0 and CreateSalesReminderDocument leaves the
                            ' header contact unset.
                            For iReverse As Integer = tbSalesDocumentsToRemind.RowCount - 1 To 0 Step -1
                                contactId = tbSalesDocumentsToRemind.GetValue(iReverse, "SalesDocument_AccountContact_ID")
                                If contactId <> 0 Then Exit For
                            Next

                            ' Tax code precedence is the account, then the company-specific
                            ' dunning row, then the dunning's global default. A company row always
                            ' wins over the global default, even when its own tax code is 0.
                            If taxCodeIdAccount = 0 Then
                                If tbFinancialAccountAndTaxCode.RowCount > 0 Then
                                    ' Take tax code from the dunning if not specified on the account
                                    taxCodeIdAccount = tbFinancialAccountAndTaxCode.GetValue(0, "DunningCompany_Taxcode_ID")
                                Else
                                    ' Or from the global dunning settings
                                    taxCodeIdAccount = allDunnings.GetById(dunningId).DefaultTaxCodeId
                                End If
                            End If
                            ' For example, an account tax code of 0 and a company row whose tax
                            ' code is 0 end here. The global default is not consulted in that
                            ' case.
                            If taxCodeIdAccount = 0 Then
                                Throw New BW2CancelledException(String.Format("Dunning mode for the account has no tax. Account [{0}], dunning id [{1}]", Portal.Cache.GetItemTextMedium(accountId), dunningId), Nothing)
                            End If


                            ' A company-specific row is taken as is. Its zero financial account is
                            ' not replaced by the global default but leads to the cancellation
                            ' below.
                            Dim financialAccountId As Long = 0
                            If tbFinancialAccountAndTaxCode.RowCount > 0 Then
                                ' Take financial account from the company specific dunning settings
                                financialAccountId = tbFinancialAccountAndTaxCode.GetValue(0, "DunningCompany_FinancialAccount_ID")
                            Else
                                ' Or from the global dunning settings
                                financialAccountId = allDunnings.GetById(dunningId).DefaultFinancialAccountId
                            End If
                            If financialAccountId = 0 Then
                                Throw New BW2CancelledException(String.Format("Dunning mode for the account has no financial account. Account [{0}], dunning id [{1}]", Portal.Cache.GetItemTextMedium(accountId), dunningId), Nothing)
                            End If


                            Dim allReminderDocuments As New List(Of SalesReminderDocumentData)

                            ' Per-invoice mode gives each invoice its own reminder. Other
                            ' documents attach to the reminder whose lines share their debtor
                            ' relation GUID. For example, invoices A (g1) and B (g2) plus a credit
                            ' C (g1) give two reminders, [A, C] and [B].
                            If Nortavex.Business.Constants.Sales.Registry.CreateOneReminderPerInvoice.Value() Then
                                ' Put sales reminder items into sales reminder documents
                                Dim salesReminderLines As New List(Of SalesReminderLineData)
                                For iDoc As Integer = 0 To tbSalesDocumentsToRemind.RowCount - 1
                                    Dim reminderLine As New SalesReminderLineData(tbSalesDocumentsToRemind, iDoc)
                                    If reminderLine.DocumentBoid = Constants.Sales.Objects.Invoice.Id Then
                                        ' True turns on the AddLine check that allows at most one
                                        ' invoice per reminder.
                                        Dim newReminder As New SalesReminderDocumentData(True)
                                        newReminder.AddLine(reminderLine)
                                        allReminderDocuments.Add(newReminder)
                                    Else
                                        salesReminderLines.Add(reminderLine)
                                    End If
                                Next
                                For Each reminderLine In salesReminderLines
                                    ' Could have used the System.Linq.Enumerable.First instead of the System.Linq.Enumerable.FirstOrDefault extension method.
                                    ' But then it is an unhandled error case if the invoice was not included during loading or before parent reminder was issued.
                                    Dim attachParentTo As SalesReminderDocumentData = allReminderDocuments.FirstOrDefault(Function(x) x.HasRelation(reminderLine))
                                    ' A non-invoice line with no related invoice in this batch
                                    ' gets no reminder line. Its reminder count is not raised,
                                    ' because the update below only covers lines that were added.
                                    If attachParentTo IsNot Nothing Then
                                        attachParentTo.AddLine(reminderLine)
                                    End If
                                Next
                            Else
                                ' Put all sales reminder items into a single sales reminder
                                Dim reminderDocument As New SalesReminderDocumentData(False)
                                allReminderDocuments.Add(reminderDocument)
                                For iDoc As Integer = 0 To tbSalesDocumentsToRemind.RowCount - 1
                                    reminderDocument.AddLine(New SalesReminderLineData(tbSalesDocumentsToRemind, iDoc))
                                Next
                            End If



                            ' Every write for this account row is queued into this script and sent
                            ' by the single Execute below. An exception before Execute leaves
                            ' nothing of the row written.
                            Using d As DBScript = Application.CreateDBScript
                                d.AddBeginTransaction()
                                d.AddCommitAllTransactionsOnExecute()
                                For Each reminderDocument As SalesReminderDocumentData In allReminderDocuments
                                    ' All reminders of one account row share the same company,
                                    ' site, account, contact, currency, financial account and tax
                                    ' code.
                                    Dim biDoc = CreateSalesReminderDocument(companyId, siteId, accountId, contactId, currencyId, financialAccountId, taxCodeIdAccount)
                                    Dim allReminderItems As New List(Of BusinessItem)
                                    For Each reminderLine As SalesReminderLineData In reminderDocument.Lines
                                        ' The lines must be created before the header is saved.
                                        ' CreateSalesReminderLine adds fees to the header totals
                                        ' and may set its due date, head description and
                                        ' ReminderCount.
                                        allReminderItems.Add(CreateSalesReminderLine(biDoc, dunningId, reminderLine, allDunnings))
                                    Next

                                    ' During line creation, the header's ReminderCount holds the
                                    ' highest level applied so far. It is reset to 0 before
                                    ' saving, so the stored header never carries a level.
                                    biDoc.Properties("SalesDocument_ReminderCount").ManagedValue = 0

                                    ' The header is queued before its items, because the items
                                    ' point to it through a ResolveID of its UniqueId. It is
                                    ' closed only after the items.
                                    biDoc.SaveToDBScript(d, False)
                                    For Each item In allReminderItems
                                        item.SaveAndCloseToDBScript(d, False)
                                    Next

                                    biDoc.CloseToDBScript(d)

                                    ' This uses the same due and balance-decreasing condition as
                                    ' increaseReminderCount in CreateSalesReminderLine. The stored
                                    ' count therefore rises exactly for the documents whose items
                                    ' recorded CurrentReminderCount + 1.
                                    Dim relatedDocumentIds = reminderDocument.Lines.Where(Function(x) x.IsDocumentDue AndAlso x.DoesDocumentDecreaseBalance).Select(Function(x) x.DocumentId)
                                    If relatedDocumentIds.Any Then
                                        ' The document ids are Long values, so the joined IN list
                                        ' is purely numeric.
                                        d.AddSQL("UPDATE terpSalesDocuments" &
                                            " SET SalesDocument_ReminderCount = SalesDocument_ReminderCount + 1" &
                                            " WHERE SalesDocument_ID IN (" & String.Join(", ", relatedDocumentIds) & ")")
                                    End If
                                Next ' reminder document

                                d.Execute()
                            End Using

                        Catch ex As Exception
                            ' The failure is logged and the loop moves on to the next selected
                            ' account row.
                            SomeReminderFailed = True
                            Portal.Trace.Log(ex, Me)

                        End Try
                    End If

                Next


                ' Reloading fires RefreshingData again, so accounts that were just reminded can
                ' drop out under the interval rules.
                tg.RefreshData()
            Catch ex As Exception
                ' Catches failures outside the per-row Try, such as loading the dunnings or
                ' refreshing the grid.
                SomeReminderFailed = True
                Portal.Trace.Log(ex, Me)
            Finally
                Application.EndHourglass()
                ' Shows one summary message for the whole run. The individual errors are only in
                ' the trace log.
                If SomeReminderFailed Then
                    MsgBox("ErrorOnReminding", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Else
                    MsgBox("FinishReminding", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Builds an unsaved reminder header dated today, in debtor status and released. The
        ''' financial account and tax code go into the item-level header properties that
        ''' CreateSalesReminderLine later reads and overwrites.
        ''' </summary>
        Private Function CreateSalesReminderDocument(ByVal companyId As Long, ByVal siteId As Long, ByVal accountId As Long, ByVal contactId As Long, ByVal currencyId As Long, ByVal financialAccountID As Long, ByVal taxCodeID As Long) As BusinessItem
            Dim biDoc As BusinessItem = CreateItem(Constants.Sales.Objects.Reminder.Guid, False)
            biDoc.Properties("SalesDocument_Company_ID").Value = companyId
            biDoc.Properties("SalesDocument_CompanySite_ID").Value = siteId
            biDoc.Properties("SalesDocument_Account_ID").Value = accountId
            If contactId <> 0 Then
                biDoc.Properties("SalesDocument_AccountContact_ID").Value = contactId
            End If
            biDoc.Properties("SalesDocument_Currency_ID").Value = currencyId
            biDoc.Properties("SalesDocument_Status_Dimension_ID").Value = BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.InDebtor
            biDoc.Properties("SalesDocument_Edit_Status_Dimension_ID").Value = SalesPurchaseBase.DocumentEditStatus.ID.Released
            biDoc.Properties("SalesDocument_Date").Value = Date.Today
            biDoc.Properties("SalesDocumentItem_FinancialAccount_ID").Value = financialAccountID
            biDoc.Properties("SalesDocument_Taxcode_ID").Value = taxCodeID
            biDoc.Properties("SalesDocumentItem_Taxcode_ID").ManagedValue = taxCodeID ' managed because different from customer setting.
            ' Starting at 0 ensures that the first line with a level of 1 or more sets the due
            ' date and description in CreateSalesReminderLine.
            biDoc.Properties("SalesDocument_ReminderCount").ManagedValue = 0
            Return biDoc
        End Function

        ''' <summary>
        ''' Collects the lines that will become one reminder document. Remind either fills one
        ''' instance with all lines or one instance per invoice.
        ''' </summary>
        Protected Class SalesReminderDocumentData
            Public ReadOnly CreateOneReminderPerInvoice As Boolean

            Private m_Lines As New List(Of SalesReminderLineData)

            Public Sub New(ByVal createOneReminderPerInvoice As Boolean)
                Me.CreateOneReminderPerInvoice = createOneReminderPerInvoice
            End Sub
            Public ReadOnly Property Lines As IEnumerable(Of SalesReminderLineData)
                Get
                    Return m_Lines
                End Get
            End Property

            Public Sub AddLine(line As SalesReminderLineData)
                ' In per-invoice mode, an invoice may only be the first line. For example, adding
                ' invoice B to a reminder that already holds invoice A throws, while credits and
                ' other documents may follow.
                If CreateOneReminderPerInvoice AndAlso m_Lines.Count > 0 AndAlso line.DocumentBoid = Constants.Sales.Objects.Invoice.Id Then
                    Throw New ArgumentException("At most one invoice is allowed in a sales reminder under the current settings")
                End If
                m_Lines.Add(line)
            End Sub
            ''' <summary>
            ''' Compares the debtor relation GUIDs without regard to case. Per-invoice mode uses
            ''' this to find the reminder a non-invoice line belongs to.
            ''' </summary>
            Public Function HasRelation(line As SalesReminderLineData) As Boolean
                Return m_Lines.Any(Function(x) String.Compare(x.DebtorRelationGuid, line.DebtorRelationGuid, True) = 0)
            End Function

        End Class
        ''' <summary>
        ''' Read-only snapshot of one row of the document query in Remind. The query must supply
        ''' every column read in the constructor.
        ''' </summary>
        Public Class SalesReminderLineData
            Public ReadOnly DocumentId As Long
            Public ReadOnly DocumentBoid As Long
            Public ReadOnly DocumentNumber As Integer
            Public ReadOnly DocumentDueDate As Date
            Public ReadOnly DocumentDate As Date
            Public ReadOnly CurrentReminderCount As Integer
            Public ReadOnly DebtorRelationGuid As String
            Public ReadOnly PaymentConditionId As Long
            Public ReadOnly DocumentDunningId As Long
            Public ReadOnly AmountTotal As Decimal

            ''' <summary>
            ''' Converts the row's columns once, so later checks and item creation need no further
            ''' table access.
            ''' </summary>
            Public Sub New(tbSalesDocumentsToRemind As Table, i As Integer)
                DocumentId = CLng(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_ID"))
                DocumentBoid = CLng(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_BOID"))
                DocumentNumber = CInt(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_Number"))
                DocumentDate = CDate(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_Date"))
                DocumentDueDate = CDate(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_DateDue"))
                PaymentConditionId = CLng(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_PaymentCondition_ID"))
                AmountTotal = CDec(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_AmountTotal"))
                CurrentReminderCount = CInt(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_ReminderCount"))
                DocumentDunningId = CLng(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_SalesReminder_ID"))
                DebtorRelationGuid = CStr(tbSalesDocumentsToRemind.GetValue(i, "SalesDocument_DebtorRelationGuid"))
            End Sub

            ''' <summary>
            ''' Negative customer saldo is limited to invoices and credit refunds
            ''' </summary>
            Public ReadOnly Property DoesDocumentDecreaseBalance As Boolean
                Get
                    ' Only documents in the negative-balance reminder group count. Within the
                    ' group, an invoice with a total of 0 or less is excluded. For example, an
                    ' invoice of 100 counts, an invoice of -20 does not.
                    If Not Constants.Sales.Groups.DebtorReminderNegativeBalance.IsMember(DocumentBoid) Then
                        Return False
                    End If
                    If DocumentBoid = Constants.Sales.Objects.Invoice.Id _
                    AndAlso AmountTotal <= 0 Then
                        Return False
                    End If

                    Return True
                End Get
            End Property
            Public ReadOnly Property IsDocumentDue As Boolean
                Get
                    ' The first test excludes an unset date (Date's default value). The day
                    ' difference is negative only when the due date is before today, so a document
                    ' due yesterday gives -1 and is due, while one due today gives 0 and is not.
                    Return DocumentDueDate > Nothing AndAlso DateDiff(DateInterval.Day, Date.Today, DocumentDueDate) < 0
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Dunnings keyed by id. Dictionary.Add throws on a duplicate id, and GetById throws for an
        ''' unknown id, which is why Remind checks Exists first.
        ''' </summary>
        Protected Class DunningCollection
            Private m_Dunnings As New Dictionary(Of Long, Dunning)
            Public Sub New(tbDunnings As Table)
                For i As Integer = 0 To tbDunnings.RowCount - 1
                    Dim d = New Dunning(tbDunnings, i)
                    m_Dunnings.Add(d.Id, d)
                Next
            End Sub
            Public Function GetById(id As Long) As Dunning
                Return m_Dunnings.Item(id)
            End Function
            Public Function Exists(id As Long) As Boolean
                Return m_Dunnings.ContainsKey(id)
            End Function


            ''' <summary>
            ''' One row of the dunning query. MaxOrder is the highest reminder level defined for the
            ''' dunning.
            ''' </summary>
            Public Class Dunning
                Public ReadOnly Id As Long
                Public ReadOnly MaxOrder As Integer
                Public ReadOnly DefaultFinancialAccountId As Long
                Public ReadOnly DefaultTaxCodeId As Long
                Public Sub New(tbDunnings As Table, i As Integer)
                    Id = CLng(tbDunnings.GetValue(i, "Dunning_ID"))
                    DefaultFinancialAccountId = CLng(tbDunnings.GetValue(i, "Dunning_FinancialAccount_ID"))
                    DefaultTaxCodeId = CLng(tbDunnings.GetValue(i, "Dunning_TaxCode_ID"))
                    MaxOrder = CInt(tbDunnings.GetValue(i, "MaxOrder"))
                End Sub
            End Class

        End Class

        ''' <summary>
        ''' Creates one reminder item for a document. For a due, balance-decreasing document it also
        ''' picks the next reminder level, adds that level's fee to the header and may move the
        ''' header's due date and description. The fees accumulate on the header across calls: with
        ''' fees of 5 and 10 on two lines, the display amount becomes 15 and tax is computed on 15.
        ''' </summary>
        Protected Function CreateSalesReminderLine(biDoc As BusinessItem, accountDunningId As Long, lineData As SalesReminderLineData, ByVal dunnings As DunningCollection) As BusinessItem

            Dim increaseReminderCount As Boolean = lineData.IsDocumentDue AndAlso lineData.DoesDocumentDecreaseBalance

            If increaseReminderCount Then
                Dim reminderDunningId As Long = lineData.DocumentDunningId
                ' A document without its own dunning falls back to the account's dunning, which
                ' Remind has already checked with Exists.
                If reminderDunningId = 0 Then
                    reminderDunningId = accountDunningId
                    ts.TraceEvent(TraceEventType.Warning, 0, "Sales document [{0}] has no dunning. Dunning [{1}] of the account is used as a fallback value.", lineData.DocumentNumber, accountDunningId)
                End If

                ' A document's own dunning is not checked with Exists. If it is not in the loaded
                ' collection, GetById throws and the whole account row fails.
                Dim maxReminderCount As Integer = dunnings.GetById(reminderDunningId).MaxOrder
                Dim reminderCount As Integer = 0
                reminderCount = lineData.CurrentReminderCount
                reminderCount += 1

                ' The level is the current count plus one, capped at the highest level. With a
                ' count of 2 and a maximum of 3 the level is 3. With a count of 3 it stays 3, so
                ' the last level repeats.
                If reminderCount > maxReminderCount Then
                    reminderCount = maxReminderCount
                End If
                ' A maximum of 0 means the dunning has no levels. The item is still created, but
                ' no fee, due date or description is applied.
                If maxReminderCount > 0 Then
                    'add the fee for that reminder overtake from the currency.
                    'get the fee
                    Dim reminderCurrencyId As Long = CLng(biDoc.Properties("SalesDocument_Currency_ID").Value)
                    Dim SQLfee As New Text.StringBuilder
                    SQLfee.Append("SELECT SalesReminderFee_Amount, SalesReminder_Days, terpDescriptions.* FROM terpSalesReminders")
                    SQLfee.Append(" JOIN terpDescriptions ON Description_ID = SalesReminder_ID")
                    ' The fee join is limited to the header currency, so the same level can carry
                    ' different fees per currency.
                    SQLfee.Append(" LEFT JOIN terpSalesRemindersFees ON SalesReminderFee_SalesReminder_ID = SalesReminder_ID AND SalesReminderFee_Currency_ID = ").Append(reminderCurrencyId)
                    SQLfee.Append(" WHERE SalesReminder_Dunning_ID = ").Append(reminderDunningId)
                    SQLfee.Append(" AND SalesReminder_Order = ").Append(reminderCount)
                    Dim tbFee = Portal.GetTableNoCacheUpdate(SQLfee.ToString)
                    ' Exactly one level row must match the dunning and level. Otherwise the
                    ' exception propagates to Remind and cancels every reminder of this account
                    ' row.
                    If tbFee.RowCount <> 1 Then
                        Throw New InvalidOperationException(String.Format("Wrong number of loaded dunning levels. Expected 1, loaded {0}. reminder count {1}, dunning {2}", tbFee.RowCount, reminderCount, reminderDunningId))
                    End If
                    Dim fee As Decimal = CDec(tbFee.GetValue(0, "SalesReminderFee_Amount"))
                    If fee > 0 Then
                        ' Starts from the display amount already on the header, so each earlier
                        ' fee is kept and this fee is added to it.
                        Dim amountDeltaDisplay = CDec(biDoc.Properties("SalesDocumentItem_AmountDisplay").Value)
                        amountDeltaDisplay += fee
                        Dim taxCodeId As Long = CLng(biDoc.Properties("SalesDocument_Taxcode_ID").Value)

                        Dim taxCalculator = Nortavex.ContainerFactory.GetItem(Of ITaxCalculator)(Nothing)
                        Dim currencyCalculator = CurrencyCalculatorFactory.Instance

                        Dim taxAmountDisplay As Decimal = 0@
                        Dim taxNet As Decimal = 0@
                        Dim taxGross As Decimal = 0@

                        ' With an inclusive code the amount already contains tax, which is
                        ' extracted. Otherwise tax is added on top. For example, if the calculator
                        ' returns 2 for a display amount of 10 under an exclusive code, the net is
                        ' 10 and the gross 12.
                        If taxCalculator.IsInclusive(taxCodeId) Then
                            taxAmountDisplay = taxCalculator.GetTaxGross(taxCodeId, amountDeltaDisplay)
                            taxNet = amountDeltaDisplay - taxAmountDisplay
                            taxGross = amountDeltaDisplay
                        Else
                            taxAmountDisplay = taxCalculator.GetTaxNet(taxCodeId, amountDeltaDisplay)
                            taxGross = amountDeltaDisplay + taxAmountDisplay
                            taxNet = amountDeltaDisplay
                        End If

                        ' The tax is rounded first. The net plus the rounded tax is then rounded
                        ' as an amount.
                        Dim roundedTaxValue = currencyCalculator.RoundSalesTax(taxAmountDisplay, reminderCurrencyId)
                        Dim roundedAmountValue = currencyCalculator.RoundSalesAmount(taxNet + roundedTaxValue.Value, reminderCurrencyId)

                        ' Add round difference to total price. Doesn't matter if it is in taxNet or tax amounts. Only that the sum is correct
                        taxGross = taxNet + roundedTaxValue.Value + roundedAmountValue.Difference

                        ' The header stores the rounded tax and both rounding differences, while
                        ' the item-level tax keeps the unrounded calculated value.
                        biDoc.Properties("SalesDocument_AmountTotal").ManagedValue = taxGross
                        biDoc.Properties("SalesDocumentItem_Amount").ManagedValue = taxNet
                        biDoc.Properties("SalesDocumentItem_AmountDisplay").ManagedValue = amountDeltaDisplay
                        biDoc.Properties("SalesDocument_AmountTax").ManagedValue = roundedTaxValue.Value
                        biDoc.Properties("SalesDocumentItem_AmountTax").ManagedValue = taxAmountDisplay
                        biDoc.Properties("SalesDocument_AmountRoundingDiff").ManagedValue = roundedAmountValue.Difference
                        biDoc.Properties("SalesDocument_AmountTaxRoundingDiff").ManagedValue = roundedTaxValue.Difference
                    End If

                    ' The header's ReminderCount holds the highest level applied so far. For lines
                    ' at levels 1, 3 and 2, the header takes the days and text of level 3, and the
                    ' level-2 line does not override them.
                    If CInt(biDoc.Properties("SalesDocument_ReminderCount").Value) < reminderCount Then
                        Dim reminderdays As Integer = CInt(tbFee.GetValue(0, "SalesReminder_Days"))
                        ' The reminder falls due the level's number of days after today.
                        biDoc.Properties("SalesDocument_DateDue").ManagedValue = Date.Today.AddDays(reminderdays)

                        ' The two-digit language number selects the column, such as
                        ' Description_Description01 from a language number of 1. When that text is
                        ' empty, the column for the user's current language is used.
                        Dim lngNumber As String = CType(biDoc, SalesPurchaseBase.Documents.DocumentBase).LanguageNumber.ToString("00")
                        Dim DescValue As String = CStr(tbFee.GetValue(0, "Description_Description" & lngNumber))
                        If DescValue = "" Then
                            DescValue = CStr(tbFee.GetValue(0, "Description_Description" & Portal.User.CurrentLanguage))
                        End If
                        biDoc.Properties("SalesDocument_HeadDescription").ManagedValue = DescValue

                        biDoc.Properties("SalesDocument_ReminderCount").ManagedValue = reminderCount
                    End If

                End If
            End If

            ' The item is created under the header, so both are queued into the same DB script by
            ' Remind.
            Dim biItem As BusinessItem = biDoc.CreateItem(Constants.Sales.Objects.ReminderItem.Guid, False)

            biItem.Properties("SalesDocumentReminderItem_Number").Value = lineData.DocumentNumber
            biItem.Properties("SalesDocumentReminderItem_Date").Value = lineData.DocumentDate
            biItem.Properties("SalesDocumentReminderItem_DateDue").Value = lineData.DocumentDueDate

            biItem.Properties("SalesDocumentReminderItem_PaymentCondition_ID").Value = lineData.PaymentConditionId
            biItem.Properties("SalesDocumentReminderItem_AmountTotal").Value = lineData.AmountTotal
            ' The item's reminder count is set only for documents whose stored count Remind raises
            ' in the same script. Other items leave it unset.
            If increaseReminderCount Then
                biItem.Properties("SalesDocumentReminderItem_ReminderCount").Value = lineData.CurrentReminderCount + 1
            End If

            ' Refers to the header by its UniqueId rather than a database id, because the header
            ' is saved in the same script as the item.
            biItem.Properties("SalesDocumentReminderItem_Reminder_SalesDocument_ID").Value = New ResolveID(biDoc.UniqueId)
            biItem.Properties("SalesDocumentReminderItem_Related_SalesDocument_ID").Value = lineData.DocumentId

            Return biItem
        End Function


        ''' <summary>
        ''' Only events from the result grid are handled here. Every event, handled or not, is still
        ''' passed to the base class at the end.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            If sender.Name = "TreeGridSearchResult" Then
                Select Case e.Name
                    Case "OnShowContextMenu"
                        Dim cp As OblaTec.BW2Browser.Controls.TreeGrid.OnShowContextMenu = e
                        ' Link clicks keep their default menu. On any other row, the context menu
                        ' offers only Remind.
                        If cp.IsLink Then Exit Select
                        Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = sender
                        Dim mb As New Tools.MenuBar
                        mb.Add(Me.Menus("Remind"))
                        tg.RowContextMenu = mb
                        e.Handled = True
                    Case "OnFilterMatching"
                        Dim ofilt As OblaTec.BW2Browser.Controls.TreeGrid.OnFilterMatching = e
                        ' Filters with a key are left to normal matching. For a filter with an
                        ' empty key, the row is reported as not matching and the event is marked
                        ' handled.
                        If ofilt.Key <> "" Then Exit Select
                        e.Handled = True
                        ofilt.IsMatching = False
                        Exit Select
                    Case "RefreshingData"
                        Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = sender
                        Dim filter As String
                        Dim RemindForDays As Integer
                        ' Each selected filter caption containing "for" is reduced to its number,
                        ' and the largest number minus one is kept. For example, "For 30 days"
                        ' loses "for" and "days", CInt gives 30, and RemindForDays becomes 29.
                        ' "days" is removed before "day" so no stray "s" remains.
                        For Each ft In tg.FilterToolbar.SelectedFilters
                            filter = ft.CaptionKey
                            If filter <> "" Then
                                If InStr(filter, "for", CompareMethod.Text) > 0 Then
                                    filter = Replace(filter, "for", "", , , CompareMethod.Text)
                                    filter = Replace(filter, "days", "", , , CompareMethod.Text)
                                    filter = Replace(filter, "day", "", , , CompareMethod.Text)
                                    RemindForDays = Math.Max(RemindForDays, CInt(filter) - 1)
                                End If
                            End If
                        Next


                        Dim t As Table = CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table
                        ' The saved selection is restored before pruning. DeleteRow then moves the
                        ' selection to row 0 whenever a selected row is removed.
                        SetCurrentRowByUserSetting(t)

                        ' Four lookups are loaded: the latest document date per account, site and
                        ' currency for one document group, used as the last reminder date; the
                        ' earliest due date among negative-balance documents; all reminder levels;
                        ' and the dunnings with their per-currency minimum amounts and MaxOrder.
                        Dim tables = Me.GetTables(New String() {
                                    "SELECT SalesDocument_Account_ID,SalesDocument_CompanySite_ID, SalesDocument_Currency_ID, MAX(SalesDocument_Date) AS MaxReminderDate" &
                                    " FROM terpSalesDocuments" &
                                    " WHERE SalesDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("695f9fd1-7023-44ae-b061-05735e958d6e").MembersID & ") AND [{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}] GROUP BY SalesDocument_Account_ID, SalesDocument_CompanySite_ID, SalesDocument_Currency_ID",
                                    "SELECT SalesDocument_Account_ID,SalesDocument_CompanySite_ID, SalesDocument_Currency_ID, MIN(SalesDocument_DateDue) AS MinDateDue" &
                                    " FROM terpSalesDocuments" &
                                    " WHERE [{SQLTemplate.SalesDocuments.WhereDebtorsRemindingNegativeSaldo}]" &
                                    " AND [{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}]" &
                                    " GROUP BY SalesDocument_Account_ID, SalesDocument_CompanySite_ID, SalesDocument_Currency_ID",
                                    "SELECT * FROM terpSalesReminders",
                                    "SELECT Dunning_ID, Dunning_NeverDun, MaxOrder, DunningAmount_Currency_ID, DunningAmount_Amount" &
                                    " FROM terpDunnings" &
                                    " LEFT JOIN terpDunningsAmounts ON DunningAmount_Dunning_ID = Dunning_ID" &
                                    " LEFT JOIN (SELECT SalesReminder_Dunning_ID, MAX(SalesReminder_Order) AS MaxOrder FROM terpSalesReminders GROUP BY SalesReminder_Dunning_ID) tDunningOrders ON tDunningOrders.SalesReminder_Dunning_ID = Dunning_ID"
                                                                 })

                        ' The multi-key indexes turn each per-row lookup into a key match instead
                        ' of a table scan. GetRowIndex returns -1 when there is no match.
                        Dim indexLastReminderDate As MultiKeyIndex = tables(0).GetMultiKeyIndex(New String() {"SalesDocument_Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID"})
                        Dim indexFirstDueDate As MultiKeyIndex = tables(1).GetMultiKeyIndex(New String() {"SalesDocument_Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID"})
                        Dim indexReminders As MultiKeyIndex = tables(2).GetMultiKeyIndex(New String() {"SalesReminder_Dunning_ID", "SalesReminder_Order"})
                        Dim indexAmounts As MultiKeyIndex = tables(3).GetMultiKeyIndex(New String() {"Dunning_ID", "DunningAmount_Currency_ID"})

                        Dim indexDocuments As Integer


                        ' The loop runs backwards because DeleteRow removes rows. Removing the row
                        ' at i does not shift the rows still to be visited.
                        For i As Integer = t.RowCount - 1 To 0 Step -1

                            ' Only negative balances remain. Rows with SD_Amount of 0 or more are
                            ' removed, and later comparisons use the absolute value.
                            If CDec(t.GetValue(i, "SD_Amount")) >= 0 Then
                                DeleteRow(t, i)
                                Continue For
                            End If

                            Dim siteId As Long = CLng(t.GetValue(i, "SalesDocument_CompanySite_ID"))
                            Dim OverRuleDunId As Long = CLng(t.GetValue(i, "Account_Sales_Remind_Dimension_ID"))
                            ' Dunning precedence is the account, then the company that owns the
                            ' row's site, then a registry entry resolved to an item id.
                            If OverRuleDunId = 0 Then
                                Dim CompID As Long = Portal.Cache.GetItemID(siteId, "[{CompanySite_Company_ID}]")
                                OverRuleDunId = Portal.Cache.GetItemID(CompID, "[{Company_Sales_Remind_Dimension_ID}]")
                            End If
                            If OverRuleDunId = 0 Then
                                'if still 0 get teh Global RemindDimension_ID setting. 
                                OverRuleDunId = Portal.GetItemIDbyGUID(Portal.RegistryEntry("ee0296bf-b4b0-473e-bba5-069f7dae5232"))
                            End If
                            Dim currencyId As Long = CLng(t.GetValue(i, "SalesDocument_Currency_ID"))

                            Dim minRequiredAmount = CDec(0)
                            ' Take the minimum amount from the dunning settings of the currency
                            indexDocuments = indexAmounts.GetRowIndex(OverRuleDunId, currencyId)
                            If indexDocuments >= 0 Then
                                minRequiredAmount = CDec(tables(3).GetValue(indexDocuments, "DunningAmount_Amount"))
                            Else
                                ' Or from the global dunning settings
                                indexDocuments = tables(3).GetRowIndex(OverRuleDunId, "Dunning_ID")
                            End If
                            ' A row is removed when its dunning is unknown, is marked never to
                            ' dun, or the debt is below the minimum. For example, with a minimum
                            ' of 50, an SD_Amount of -30 is removed and -80 is kept.
                            If indexDocuments = -1 _
                                OrElse CBool(tables(3).GetValue(indexDocuments, "Dunning_NeverDun")) _
                                OrElse minRequiredAmount > Math.Abs(CDec(t.GetValue(i, "SD_Amount"))) Then
                                DeleteRow(t, i)
                                Continue For
                            End If

                            Dim accountId As Long = CLng(t.GetValue(i, "Account_ID"))
                            ' A count above 0 means the account was reminded before. The interval
                            ' since the last reminder is then checked before the due date.
                            Dim reminderCount As Integer = CInt(t.GetValue(i, "MaxReminderCount"))
                            If reminderCount > 0 Then

                                Dim reminderDays As Integer
                                ' indexDocuments still points at the dunning row found for the
                                ' minimum-amount check above.
                                Dim maxReminderCount As Integer = CInt(tables(3).GetValue(indexDocuments, "MaxOrder"))

                                If reminderCount > maxReminderCount Then
                                    reminderCount = maxReminderCount
                                End If
                                ' If no level matches the dunning and capped count, reminderDays
                                ' stays 0. The interval check then needs only one day to have
                                ' passed.
                                indexDocuments = indexReminders.GetRowIndex(OverRuleDunId, reminderCount)
                                If indexDocuments > -1 Then
                                    reminderDays = CInt(tables(2).GetValue(indexDocuments, "SalesReminder_Days"))
                                End If

                                indexDocuments = indexLastReminderDate.GetRowIndex(accountId, siteId, currencyId)
                                If indexDocuments > -1 Then
                                    Dim lastReminderDate As Date = CDate(tables(0).GetValue(indexDocuments, "MaxReminderDate"))
                                    ' The row stays only after the level's interval has passed.
                                    ' For example, with a last date on the 1st and 14 days, the
                                    ' row is removed up to and including the 15th and shown from
                                    ' the 16th.
                                    If DateDiff(DateInterval.Day, lastReminderDate.AddDays(reminderDays), Date.Today) <= 0 Then
                                        DeleteRow(t, i)
                                        Continue For
                                    End If

                                    ' When no last-reminder row exists for the key, this due-date
                                    ' check is skipped and the row is kept.
                                    indexDocuments = indexFirstDueDate.GetRowIndex(accountId, siteId, currencyId)
                                    If indexDocuments > -1 Then
                                        Dim tbFirstDueDate As Date = CDate(tables(1).GetValue(indexDocuments, "MinDateDue"))
                                        ' The earliest due date must be before today minus
                                        ' RemindForDays. For example, with RemindForDays at 29, a
                                        ' document due 40 days ago keeps the row, while one due 20
                                        ' days ago removes it.
                                        If DateDiff(DateInterval.Day, tbFirstDueDate, Date.Today.AddDays(-RemindForDays)) <= 0 Then
                                            DeleteRow(t, i)
                                            Continue For
                                        End If
                                    End If
                                End If

                            Else
                                ' An account that was never reminded is checked only against the
                                ' due date. With no due-date row it is kept.
                                indexDocuments = indexFirstDueDate.GetRowIndex(accountId, siteId, currencyId)
                                If indexDocuments > -1 Then
                                    Dim tbFirstDueDate As Date = CDate(tables(1).GetValue(indexDocuments, "MinDateDue"))
                                    If DateDiff(DateInterval.Day, tbFirstDueDate, Date.Today.AddDays(-RemindForDays)) <= 0 Then
                                        DeleteRow(t, i)
                                        Continue For
                                    End If
                                End If
                            End If
                        Next


                        ' The rows that remain can change whether a current row exists, so the
                        ' menu is recomputed.
                        RaiseEvent MenuChanged(Me, System.EventArgs.Empty)
                        e.Handled = True
                    Case "SelectionChanged", "AfterRefreshingData"
                        Dim tg As OblaTec.BW2Browser.Controls.TreeGrid = sender
                        ' A negative index means no current row, so the clearing grid is emptied
                        ' with the always-false restriction.
                        Dim i As Integer = tg.InnerTable.CurrentRowIndex
                        Dim tg2 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TGClearingPayment")
                        If i < 0 Then
                            tg2.SQLAdditionalRestrictions("REST") = "0=1"
                        Else
                            Dim accountId As Long = CLng(tg.InnerTable.GetValue(i, "Account_ID"))
                            Dim currencyId As Long = CLng(tg.InnerTable.GetValue(i, "SalesDocument_Currency_ID"))
                            Dim siteId As Long = CLng(tg.InnerTable.GetValue(i, "SalesDocument_CompanySite_ID"))
                            ' Restricts the clearing grid to the same account, site and currency
                            ' as the current result row.
                            tg2.SQLAdditionalRestrictions("REST") = "SalesDocument_Account_ID=" & accountId &
                                " AND SalesDocument_CompanySite_ID=" & siteId &
                                " AND SalesDocument_Currency_ID=" & currencyId
                            ' Add the user last selected treegrid row.
                            ' to the userSettings 
                            Me.SaveUserSettings()

                        End If
                        ' The clearing grid is reloaded in both cases so it follows the new
                        ' restriction.
                        tg2.RefreshData()
                End Select
            End If
            MyBase.OnControlEvent(sender, e)
        End Sub


        ''' <summary>
        ''' Removes a row. If that row was selected, row 0 becomes selected so a selection remains
        ''' while rows exist. A Nothing table is ignored.
        ''' </summary>
        Private Sub DeleteRow(t As Table, i As Integer)
            If t Is Nothing = False Then
                Dim blnLastSelected As Boolean = t.Rows.Selected(i)
                t.DeleteRow(i)
                If blnLastSelected = True AndAlso t.RowCount > 0 Then
                    t.Rows.Selected(0) = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Stores the first selected row's key as "account;site;currency", so
        ''' SetCurrentRowByUserSetting can reselect it after the next refresh. Any error is
        ''' swallowed, so saving never interrupts a selection change.
        ''' </summary>
        Private Sub SaveUserSettings()

            Try
                Dim t As Table = CType(Me.Host.Control("TreeGridSearchResult"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable
                If t.RowCount > 0 Then
                    Dim i As Integer = -1
                    For n As Integer = 0 To t.RowCount - 1
                        If t.Rows(n).Selected Then
                            i = n
                            Exit For
                        End If
                    Next
                    If i > -1 Then
                        Dim accountId As Long = CLng(t.GetValue(i, "Account_ID"))
                        Dim siteId As Long = CLng(t.GetValue(i, "SalesDocument_CompanySite_ID"))
                        Dim currencyId As Long = CLng(t.GetValue(i, "SalesDocument_Currency_ID"))

                        UserSettings.SetValue("Selected", accountId & ";" & siteId & ";" & currencyId)
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Reselects the row stored by SaveUserSettings. For example, "12;3;7" selects the row with
        ''' account 12, site 3 and currency 7. An empty setting or a key that is no longer listed
        ''' selects row 0, and a malformed setting is swallowed.
        ''' </summary>
        Private Sub SetCurrentRowByUserSetting(t As Table)

            Try
                If t.RowCount > 0 Then
                    Dim setting As String = UserSettings.GetString("Selected")
                    If setting = "" Then
                        t.Rows.Selected(0) = True
                        t.CurrentRowIndex = 0
                    Else
                        Dim strSelected() As String = setting.Split(";")

                        Dim accountId As Long = CLng(strSelected(0))
                        Dim siteId As Long = CLng(strSelected(1))
                        Dim currencyId As Long = CLng(strSelected(2))

                        Dim i As Integer = t.GetMultiKeyIndex("Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID").GetRowIndex(accountId, siteId, currencyId)

                        If i > -1 Then
                            t.Rows.Selected(i) = True
                            t.CurrentRowIndex = i

                        Else
                            t.Rows.Selected(0) = True
                            t.CurrentRowIndex = 0
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Any created item from the watched object group invalidates both grids so they reload the
        ''' next time they are shown.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemCreated(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
            If boi.IsInGroup("20690b88-9988-4c24-a7f3-55c120674d8b") Then
                Dim tg1 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TreeGridSearchResult")
                tg1.InvalidateData()
                Dim tg2 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TGClearingPayment")
                tg2.InvalidateData()
            End If
        End Sub
        ''' <summary>
        ''' Same invalidation as for created items, so updated items in the group refresh both
        ''' grids.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemUpdated(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
            If boi.IsInGroup("20690b88-9988-4c24-a7f3-55c120674d8b") Then
                Dim tg1 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TreeGridSearchResult")
                tg1.InvalidateData()
                Dim tg2 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TGClearingPayment")
                tg2.InvalidateData()
            End If
        End Sub
        ''' <summary>
        ''' Same invalidation as for created items, so deleted items in the group refresh both
        ''' grids.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemDeleted(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo)
            If boi.IsInGroup("20690b88-9988-4c24-a7f3-55c120674d8b") Then
                Dim tg1 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TreeGridSearchResult")
                tg1.InvalidateData()
                Dim tg2 As OblaTec.BW2Browser.Controls.TreeGrid = Me.Host.Control("TGClearingPayment")
                tg2.InvalidateData()
            End If
        End Sub


        ''' <summary>
        ''' The class supplies its own menus through the IMenuProvider members below.
        ''' </summary>
        Public Overrides Function GetMenuProvider() As OblaTec.BW2Browser.Controls.IMenuProvider
            Return Me
        End Function

        ''' <summary>
        ''' Selecting a different result row can change whether Remind is offered, so the host is
        ''' told to query GetMenus again.
        ''' </summary>
        Private Sub m_TreeGrid_SelectionChanged(sender As Forms.Control) Handles m_TGAccounts.SelectionChanged
            RaiseEvent MenuChanged(Me, System.EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Remind is offered only while the result grid has a current row. The report entry is
        ''' always offered. A closed item throws instead of returning menus.
        ''' </summary>
        Public Function GetMenus() As IEnumerable(Of Tools.MenuItem) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetMenus
            If IsClosed Then Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("Item was closed", Nothing)
            Dim l As New List(Of Tools.MenuItem)
            ' hide menus
            If m_TGAccounts.InnerTable.CurrentRowIndex > -1 Then
                l.Add(Me.Menus("Remind"))
            End If
            l.Add(Me.Menus("AccountsToDunReport"))
            Return l

        End Function

        ''' <summary>
        ''' These keys must match those created in OnCreate.
        ''' </summary>
        Public Shadows Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetSupportedMenuKeys
            Return New String() {"Remind", "AccountsToDunReport"}
        End Function

        ''' <summary>
        ''' Reports the GUID of the business object this screen belongs to, as the menu owner.
        ''' </summary>
        Public Function GetOwnerBusinessObjectGuid() As String Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetOwnerBusinessObjectGuid
            Return MyBase.BusinessObject.GUID

        End Function
    End Class


End Namespace
