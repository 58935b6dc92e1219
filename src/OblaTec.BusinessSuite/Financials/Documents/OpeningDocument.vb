' Implements the opening-balance financial document, which posts the asset and liability balances
' that carry into an accounting period and tracks whether that period is in process or completed.
' The create and layout hooks add the entry-update, period-status and difference menu items. Menu
' clicks first check posting-period permission and then rebuild the entries in one transactional
' script or switch the period status. The shared delete and release handlers and the save hook
' stop changes that would conflict with documents dated inside the period or with other released
' opening documents. RefreshDifference caches the signed total in m_diff, and CanSave reads it, so
' saving stays disabled until the entries balance.
Imports System.Drawing
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business
Imports Constants = Nortavex.Business.Constants

Namespace Financials.Documents
    Public Class OpeningDocument
        Inherits FinancialDocumentBase

        ''' <summary>
        ''' Dimension IDs for the in-process and completed period states, resolved in OnCreate. They
        ''' stay 0 until then, so the status comparisons in the menu and read-only logic depend on
        ''' OnCreate having run.
        ''' </summary>
        Private m_PeriodInProcessID As Long
        Private m_PeriodCompletedID As Long

#Region "IO-Menus"
        ''' <summary>
        ''' Last total computed by RefreshDifference and the only input to CanSave. Its starting
        ''' value of 0 lets a document save before any difference has been computed.
        ''' </summary>
        Private m_diff As Decimal = 0

        ''' <summary>
        ''' End of the period this opening document covers. It pairs with DocumentDate in the
        ''' posting-permission checks and in the date-change check run before saving.
        ''' </summary>
        Protected ReadOnly Property DocumentDateEnd As Date
            Get
                Return CDate(Properties("FinancialDocument_DateEnd").Value)
            End Get
        End Property

        ''' <summary>
        ''' Check wether a booking period is open (approved), to create an account entry.
        ''' </summary>
        ''' <returns>True, if at least one booking period is open (approved), to create an account entry.</returns>
        Public Shared Function IsBookingPeriodOpen(ManualDate As Date, CompanyID As Long, CompanySiteID As Long) As Boolean
            ' Both IDs are looked up by GUID on every call, because this shared method has no
            ' instance fields to hold them.
            Dim openingDocumentMDID As Long = Portal.CurrentInstance.GetItemIDbyGUID("e35e0fb9-e48e-459d-8bf9-e26080229e18")
            Dim periodCompletedID As Long = Portal.CurrentInstance.GetItemIDbyGUID("ddf3206c-b070-46aa-930f-a2ce9712618d")
            Dim strWhere As String = String.Empty

            ' Matches released, top-level opening documents of the company whose date range
            ' contains ManualDate. Each matching row yields 0 if its accounting period is
            ' completed and 1 otherwise. For example, a manual date inside a released period that
            ' is still in process yields 1.
            strWhere = "SELECT CASE WHEN FinancialDocument_AccountingPeriod_Status_Dimension_ID = " & periodCompletedID &
                       " THEN 0 ELSE 1 END" &
                       " AS OpenBookingPeriod" &
                       " FROM terpFinancialDocuments" &
                       " WHERE FinancialDocument_Source_FinancialDocument_ID IS NULL" &
                       " AND FinancialDocument_Date <= " & BusinessProperty.GetTimeStamp(ManualDate, DateFormat.ShortDate) &
                       " AND FinancialDocument_DateEnd >= " & BusinessProperty.GetTimeStamp(ManualDate, DateFormat.ShortDate) &
                       " AND FinancialDocument_Company_ID = " & CompanyID &
                       " AND FinancialDocument_BOID = " & openingDocumentMDID &
                       " AND FinancialDocument_Status_Dimension_ID = " & FinancialDocumentStatus.ID.Released
            ' The first value returned is converted to a Boolean, so 1 gives True (open) and 0
            ' gives False (completed).
            Return CBool(Portal.CurrentInstance.GetSQLValue(strWhere))
        End Function

#End Region

#Region "Create"

        Protected Overrides Sub OnCreate()
            ' The menu items are registered before the base create runs, so OnFillToolBar,
            ' SetReadOnly and UpdateMenuItems can look them up by key.
            Menus.Add("UpdateAccountingEntries", "UpdateAccountingEntries", "financialentryitem1", "")
            Menus.Add("ChangeAccountingPeriod", "CompleteAccountingPeriod", "redo", "")
            Menus.AddInfoMenuItem("Difference", "", "", "").ForeColor = Color.Blue

            m_PeriodInProcessID = Portal.GetItemIDbyGUID("7bdec371-6819-48c2-8433-38395ad78e5d")
            m_PeriodCompletedID = Portal.GetItemIDbyGUID("ddf3206c-b070-46aa-930f-a2ce9712618d")

            MyBase.OnCreate()

            ' Appends a condition to the company rule the base already set, so a selectable
            ' company must also pass the collective-documents template condition.
            Properties("FinancialDocument_Company_ID").UserValidationRuleSQL &= " AND [{SQLTemplate.CollectiveDocuments.WhereCompanyAllowFinancialAcccounts}]"
        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            ' Any failure here, such as a missing or differently typed grid control, is swallowed,
            ' and the form then opens without the difference indicator.
            Try
                Dim tg As TreeGrid = CType(Host.Control("TGAccountingEntries"), TreeGrid)
                ' Opens a separate cell group on the grid toolbar so the difference item sits
                ' apart from the grid's own buttons.
                Dim group As Integer = tg.ToolBar.AddCell(False)

                tg.ToolBar.Add(Menus("Difference"), True, group)
                ' Fills in the caption and colour right away, because the grid's RefreshingData
                ' event only updates the indicator on later reloads.
                RefreshDifference()
            Catch
            End Try
        End Sub

        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            ' Edit stays enabled on a read-only document so the user can still switch it into edit
            ' mode.
            If [ReadOnly] Then Menus("Edit").Enabled = True

            Host.ToolBar.Add(Menus("UpdateAccountingEntries"), True, 0)
            Host.ToolBar.Add(Menus("ChangeAccountingPeriod"), True, 0)

            ' Sets the period button's caption and icon to match the status that was loaded.
            UpdateMenuItems()
        End Sub
#End Region


#Region "Events"
        ''' <summary>
        ''' Shared delete hook. Unless the deletion is unchecked, it refuses to delete a top-level
        ''' opening document that is not in process while other documents of the same company are
        ''' dated inside its period. The deletion then continues in the base handler.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
            If Not DeleteInfo.IsDeletingUnchecked Then
                Dim parentID As Long = 0
                Dim statusID As Long = 0
                ' Reads the stored row uncached. If no row exists, both IDs stay 0, and the period
                ' check then finds nothing for that ID.
                Dim tFD As Table = DeleteInfo.Portal.GetTableNoCacheUpdate("SELECT FinancialDocument_Source_FinancialDocument_ID" &
                                                                           ", FinancialDocument_Status_Dimension_ID" &
                                                                           ", FinancialDocument_Date" &
                                                                           ", FinancialDocument_DateEnd" &
                                                                           " FROM terpFinancialDocuments" &
                                                                           " WHERE FinancialDocument_ID = " & ItemID)
                If tFD.RowCount > 0 Then
                    parentID = tFD.GetValueAsInt64(0, "FinancialDocument_Source_FinancialDocument_ID")
                    statusID = tFD.GetValueAsInt64(0, "FinancialDocument_Status_Dimension_ID")
                End If
                ' Documents derived from a source document, and documents whose status is in
                ' process, skip the period check and can be deleted freely.
                If parentID = 0 AndAlso statusID <> Constants.Finance.Dimensions.FinancialDocumentStatusInProcess.Id Then
                    If FinancialDocumentsExistInPeriod(ItemID, DeleteInfo.Portal) Then
                        Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("RecordingsOnDocument", Nothing)
                    End If
                End If
            End If
            ' Passes control to the base class's delete handling once the guard has allowed the
            ' delete.
            ReflectionInfo.InvokeBaseClass()
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            ' ID is converted to a Boolean, so the checks run only for a document that already has
            ' a nonzero ID. A new document skips them.
            If Not Cancel AndAlso ID Then
                If Properties("FinancialDocument_Date").HasChanged OrElse Properties("FinancialDocument_DateEnd").HasChanged Then
                    ' A closed period locks both dates. The change is logged and the save is
                    ' cancelled with an exception, not through the Cancel flag.
                    If Properties("FinancialDocument_AccountingPeriod_Status_Dimension_ID").ValueAsInt64 = Constants.Finance.Dimensions.AccountingPeriodStatusClosed.Id Then
                        Me.Portal.Trace.Log("Dates of an opening entry cannot be changed if it is closed", Me)
                        Throw New BW2CancelledException("DontEditDocument", Nothing)
                    ElseIf FinancialDocumentsDifferenceExistInPeriod(ID, Portal, DocumentDate, DocumentDateEnd) Then
                        Me.Portal.Trace.Log("Dates of an opening entry cannot be changed if there are entries in this period", Me)
                        Throw New BW2CancelledException("DontEditDocument", Nothing)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Release guard. The blocked date, if set, must lie strictly inside the period, and the
        ''' period must not overlap any other released opening document of the same company.
        ''' </summary>
        Public Overrides Sub SetStatusReleased()
            If Not Properties("FinancialDocument_DateBlocked").IsEmpty Then
                ' With a period of Jan 1 to Dec 31, a blocked date of Jan 1 or Dec 31 is rejected,
                ' while Jun 30 passes.
                If CDate(Properties("FinancialDocument_DateBlocked").Value) <= CDate(Properties("FinancialDocument_Date").Value) OrElse CDate(Properties("FinancialDocument_DateBlocked").Value) >= CDate(Properties("FinancialDocument_DateEnd").Value) Then
                    Throw New BW2CancelledException("ErrorDateBlocked", Nothing)
                End If
            End If

            Dim FinancialDocument_Source_FinancialDocument_ID As Long = CLng(Properties("FinancialDocument_Source_FinancialDocument_ID").Value)
            Dim TimestampDateStart As String = BusinessProperty.GetTimeStamp(CDate(Properties("FinancialDocument_Date").Value), DateFormat.ShortDate)
            Dim TimestampDateEnd As String = BusinessProperty.GetTimeStamp(CDate(Properties("FinancialDocument_DateEnd").Value), DateFormat.ShortDate)
            Dim SQLQuery As String = "SELECT COUNT (*) FROM terpFinancialDocuments WHERE FinancialDocument_BOID=" & Constants.Finance.Objects.OpeningDocument.Id
            ' A document that has a source leaves that source out of the overlap count, so a
            ' document derived from another opening document does not clash with it.
            If FinancialDocument_Source_FinancialDocument_ID <> 0 Then
                SQLQuery &= " AND FinancialDocument_ID <> " & FinancialDocument_Source_FinancialDocument_ID
            End If
            SQLQuery &= " AND FinancialDocument_Status_Dimension_ID=" & FinancialDocumentBase.FinancialDocumentStatus.ID.Released
            SQLQuery &= " AND FinancialDocument_Company_ID=" & CompanyId
            ' Four BETWEEN tests cover every overlap case. Either end of this period can fall
            ' inside another period, or another period can start or end inside this one. For
            ' example, Jul 1 to Jun 30 of the next year overlaps an existing Jan 1 to Dec 31
            ' through its start date.
            SQLQuery &= " AND (" & TimestampDateStart & " BETWEEN FinancialDocument_Date AND FinancialDocument_DateEnd OR "
            SQLQuery &= TimestampDateEnd & " BETWEEN FinancialDocument_Date AND FinancialDocument_DateEnd OR "
            SQLQuery &= "FinancialDocument_Date BETWEEN " & TimestampDateStart & " AND " & TimestampDateEnd &
                        " OR FinancialDocument_DateEnd BETWEEN" & TimestampDateStart & " AND " & TimestampDateEnd & ")"

            If CInt(Portal.GetSQLValue(SQLQuery)) > 0 Then
                Throw New BW2CancelledException("AccountingPeriodOverlap", Nothing)
            End If
            ' The base release runs only after both checks have passed. Either failure throws
            ' before the status changes.
            MyBase.SetStatusReleased()
        End Sub

        ''' <summary>
        ''' Returns True if the company has any top-level document that is not an opening document
        ''' and is dated within the stored period of ItemID. Opening documents and derived documents
        ''' are excluded. The CTE yields one row, and the JOIN ON 1 = 1 attaches it to every
        ''' candidate, so if ItemID does not exist nothing matches and the result is False.
        ''' </summary>
        Private Shared Function FinancialDocumentsExistInPeriod(ItemID As Long, p As OblaTec.BW2Browser.Portal) As Boolean
            Dim queryDocumentsExist = String.Format(
"
WITH tOpeningDocument AS (
    SELECT FinancialDocument_ID, FinancialDocument_Company_ID
    , FinancialDocument_Date AS DateStart, FinancialDocument_DateEnd AS DateEnd
    FROM terpFinancialDocuments
    WHERE FinancialDocument_ID = {0}
    )
SELECT terpFinancialDocuments.FinancialDocument_ID, FinancialDocument_Number
FROM terpFinancialDocuments
JOIN tOpeningDocument ON 1 = 1
WHERE FinancialDocument_Date BETWEEN DateStart AND DateEnd
AND terpFinancialDocuments.FinancialDocument_Company_ID = tOpeningDocument.FinancialDocument_Company_ID
AND terpFinancialDocuments.FinancialDocument_ID <> tOpeningDocument.FinancialDocument_ID
AND FinancialDocument_Source_FinancialDocument_ID IS NULL 
AND FinancialDocument_BOID <> {1}",
                ItemID,
                Constants.Finance.Objects.OpeningDocument.Id)
            Dim tDocumentsExistence As Table = p.GetTableNoCacheUpdate(queryDocumentsExist)
            ' Only the first match is logged, to give the trace a concrete document ID and number
            ' to look up.
            If tDocumentsExistence.RowCount > 0 Then
                p.Trace.Log($"Account period contains at least one finacial document: id = {tDocumentsExistence.GetValue(0, 0)}, number = {tDocumentsExistence.GetValue(0, 1)}", Nothing)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Detects whether a change to the dates would alter the set of documents the period
        ''' contains. It takes the set under the stored dates, takes the set under dateStart and
        ''' dateEnd, and returns True if the two sets differ in any way.
        ''' </summary>
        Private Shared Function FinancialDocumentsDifferenceExistInPeriod(ItemID As Long, p As OblaTec.BW2Browser.Portal, dateStart As Date, dateEnd As Date) As Boolean
            Dim queryDocumentDates = String.Format(
"
WITH tOpeningDocument AS (
    SELECT FinancialDocument_ID, FinancialDocument_Company_ID
    , FinancialDocument_Date AS DateStart, FinancialDocument_DateEnd AS DateEnd
    FROM terpFinancialDocuments
    WHERE FinancialDocument_ID = {0}
    )
SELECT terpFinancialDocuments.FinancialDocument_ID, FinancialDocument_Number
FROM terpFinancialDocuments
JOIN tOpeningDocument ON 1 = 1
WHERE FinancialDocument_Date BETWEEN DateStart AND DateEnd
AND terpFinancialDocuments.FinancialDocument_Company_ID = tOpeningDocument.FinancialDocument_Company_ID
AND terpFinancialDocuments.FinancialDocument_ID <> tOpeningDocument.FinancialDocument_ID
AND FinancialDocument_Source_FinancialDocument_ID IS NULL 
AND FinancialDocument_BOID <> {1}",
                ItemID,
                Nortavex.Business.Constants.Finance.Objects.OpeningDocument.Id)
            ' This query has the same filters as the first but uses the new dates passed in
            ' instead of the stored ones, so only the date range differs between the two results.
            Dim queryNewDocumentDates = String.Format(
"
WITH tOpeningDocument AS (
    SELECT FinancialDocument_ID, FinancialDocument_Company_ID
    FROM terpFinancialDocuments
    WHERE FinancialDocument_ID = {0}
    )
SELECT terpFinancialDocuments.FinancialDocument_ID, FinancialDocument_Number
FROM terpFinancialDocuments
JOIN tOpeningDocument ON 1 = 1
WHERE FinancialDocument_Date BETWEEN {1} AND {2}
AND terpFinancialDocuments.FinancialDocument_Company_ID = tOpeningDocument.FinancialDocument_Company_ID
AND terpFinancialDocuments.FinancialDocument_ID <> tOpeningDocument.FinancialDocument_ID
AND FinancialDocument_Source_FinancialDocument_ID IS NULL 
AND FinancialDocument_BOID <> {3}",
                ItemID,
                BusinessProperty.GetTimeStamp(dateStart, DateFormat.GeneralDate),
                BusinessProperty.GetTimeStamp(dateEnd, DateFormat.GeneralDate),
                Nortavex.Business.Constants.Finance.Objects.OpeningDocument.Id)
            ' Both queries run in one call, and the tables come back in the order the queries were
            ' given.
            Dim tDocumentsDatesArr = p.GetTablesNoCacheUpdate(
                queryDocumentDates,
                queryNewDocumentDates
            )

            ' Each row becomes an (ID, number) tuple, so the set operations below compare
            ' documents by value.
            Dim dateDocuments = tDocumentsDatesArr(0).GetTableRows().Select(Function(c) (c.AsInt64("FinancialDocument_ID"), c.AsInt32("FinancialDocument_Number"))).ToList()
            Dim newDateDocuments = tDocumentsDatesArr(1).GetTableRows().Select(Function(c) (c.AsInt64("FinancialDocument_ID"), c.AsInt32("FinancialDocument_Number"))).ToList()

            ' get symmetric difference of two lists above
            Dim firstDifferent = dateDocuments.Except(newDateDocuments).Union(newDateDocuments.Except(dateDocuments)).FirstOrDefault
            ' FirstOrDefault on an empty difference returns a tuple whose Item1 is 0, and that
            ' value stands for "no difference".
            If firstDifferent.Item1 <> 0 Then
                p.Trace.Log($"Account period contains at least one finacial document: id = {firstDifferent.Item1}, number = {firstDifferent.Item2}", Nothing)
                Return True
            End If
            Return False
        End Function

        Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "UpdateAccountingEntries"
                    Dim tg As TreeGrid = Nothing
                    ' Both actions require general-ledger posting permission for the whole period,
                    ' company and site. Without it, the user is told why and focus moves to the
                    ' start date.
                    If PostingPeriodPermissionService.HasPermission(
                        Nortavex.Business.Finance.PostingPeriod.PostingPeriodPermissions.GeneralLedger,
                        DocumentDate,
                        DocumentDateEnd,
                        CompanyId,
                        CompanySiteId
                    ) Then
                        ' If the grid cannot be found, tg stays Nothing. The update still runs but
                        ' is not followed by a grid refresh.
                        Try
                            tg = CType(Host.Control("TGAccountingEntries"), TreeGrid)
                        Catch ex As Exception
                        End Try

                        ' Confirmation is asked only when the grid already shows entries, because
                        ' the update deletes them. An empty or missing grid goes straight to the
                        ' update.
                        If tg Is Nothing OrElse tg.InnerTable.RowCount = 0 OrElse MsgBox("AccountingEntriesDelete", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.OKCancel, Nothing, "") = MessageBoxButton.OK Then
                            UpdateAccountingEntries()
                            If tg IsNot Nothing Then
                                tg.RefreshData()
                            End If
                        End If
                    Else
                        ShowInformation(Of IInteractive)("NoBookingCauseOfLimitation", "Prime", False, Nothing)
                        Properties("FinancialDocument_Date").SetFocus()
                    End If
                Case "ChangeAccountingPeriod"
                    If PostingPeriodPermissionService.HasPermission(
                        Nortavex.Business.Finance.PostingPeriod.PostingPeriodPermissions.GeneralLedger,
                        DocumentDate,
                        DocumentDateEnd,
                        CompanyId,
                        CompanySiteId
                    ) Then
                        ' Works as a toggle. A completed period goes back to in process, an
                        ' in-process period is completed, and any other status is treated like
                        ' completed and set to in process.
                        Select Case CLng(Properties("FinancialDocument_AccountingPeriod_Status_Dimension_ID").Value)
                            Case m_PeriodCompletedID
                                UpdateAccountingPeriod()
                            Case m_PeriodInProcessID
                                CompleteAccountingPeriod()
                            Case Else
                                UpdateAccountingPeriod()
                        End Select
                    Else
                        ShowInformation(Of IInteractive)("NoBookingCauseOfLimitation", "Prime", False, Nothing)
                        Properties("FinancialDocument_Date").SetFocus()
                    End If
            End Select
        End Sub
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                ' A status change can alter both the period button's caption and whether the entry
                ' update is allowed, so both are refreshed.
                Case "FinancialDocument_AccountingPeriod_Status_Dimension_ID"
                    UpdateMenuItems()
                    SetReadOnly()
            End Select
        End Sub
        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            If sender.Name = "TGAccountingEntries" Then
                Select Case e.Name
                    Case "RefreshingData"
                        ' Each grid reload recalculates the difference, so the save buttons follow
                        ' the entries that were just loaded.
                        RefreshDifference()
                End Select
            End If
        End Sub

#End Region


#Region "Methods"
        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            If [ReadOnly] Then Menus("Edit").Enabled = True
            ' Rebuilding entries is allowed only on an editable document whose period is in
            ' process. A completed period keeps its entries fixed.
            Menus("UpdateAccountingEntries").Enabled = (Not [ReadOnly] AndAlso CLng(Properties("FinancialDocument_AccountingPeriod_Status_Dimension_ID").Value) = m_PeriodInProcessID)
            Menus("ChangeAccountingPeriod").Enabled = Not [ReadOnly]
        End Sub

        ''' <summary>
        ''' Shows the action that a click would perform. Completed and unknown statuses show
        ''' "update" with the undo icon, and in process shows "complete" with the redo icon.
        ''' </summary>
        Private Sub UpdateMenuItems()
            Select Case CLng(Properties("FinancialDocument_AccountingPeriod_Status_Dimension_ID").Value)
                Case m_PeriodCompletedID
                    Menus("ChangeAccountingPeriod").SetCaptionKey("UpdateAccountingPeriod")
                    Menus("ChangeAccountingPeriod").PictureID = "undo"
                Case m_PeriodInProcessID
                    Menus("ChangeAccountingPeriod").SetCaptionKey("CompleteAccountingPeriod")
                    Menus("ChangeAccountingPeriod").PictureID = "redo"
                Case Else
                    Menus("ChangeAccountingPeriod").SetCaptionKey("UpdateAccountingPeriod")
                    Menus("ChangeAccountingPeriod").PictureID = "undo"
            End Select
        End Sub

        ''' <summary>
        ''' Rebuilds the opening entries from account balances. The deletions of the existing items
        ''' and the inserts of the new ones are queued in one transactional script and written
        ''' together when Execute runs. Failures are logged and shown, and the progress bar and
        ''' hourglass are reset in every case.
        ''' </summary>
        Private Sub UpdateAccountingEntries()
            Try
                Using DBS As DBScript = Portal.CreateTransactionalDBScript
                    Dim SQLQuery As String = "SELECT FinancialDocumentItem_ID, FinancialDocumentItem_BOID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID

                    ' Existing items of the four entry types are queued for unchecked deletion.
                    ' They remain readable until Execute, which lets the rate prompt below still
                    ' average their rates.
                    DBS.AddDeleteItemsUnchecked(SQLQuery, Constants.Finance.Objects.AccountingEntry.Id)
                    DBS.AddDeleteItemsUnchecked(SQLQuery, Constants.Finance.Objects.AccountingEntryVat.Id)
                    DBS.AddDeleteItemsUnchecked(SQLQuery, Constants.Finance.Objects.AccountingEntryRoundingCorrection.Id)
                    DBS.AddDeleteItemsUnchecked(SQLQuery, Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Id)

                    ' Load accounts
                    Dim Company_ID As Long = CLng(Properties("FinancialDocument_Company_ID").Value)
                    ' Loads active asset and liability accounts that either have no item security
                    ' or are linked to this company through an item security setting. The results
                    ' are ordered by code, so the first and last rows give the code range.
                    SQLQuery = "SELECT FinancialAccount_ID, FinancialAccount_Code, FinancialAccount_Type_Dimension_ID, FinancialAccount_Currency_ID " &
                               "FROM terpFinancialAccounts " &
                               "WHERE FinancialAccount_Active=1 " &
                               "AND (FinancialAccount_ItemSecurityActive=0 OR EXISTS" &
                               " (SELECT * FROM terpItemsSecuritySettings" &
                               " WHERE ItemSecuritySetting_BOID = " & Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519") &
                                   " AND ItemSecuritySetting_Item_ID=FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID=" & Company_ID & ")) " &
                               "AND FinancialAccount_Type_Dimension_ID IN (" & Constants.Finance.Dimensions.FinancialAccountTypeAsset.Id & "," & Constants.Finance.Dimensions.FinancialAccountTypeLiability.Id & ") " &
                               "ORDER BY FinancialAccount_Code"
                    Dim tAccount As Table = Portal.GetTable(SQLQuery)
                    ' With no matching accounts, only the queued deletions run, which leaves the
                    ' document without entries.
                    If tAccount.RowCount > 0 Then
                        ' Load balances
                        Dim AccountCodeStart As String = CStr(tAccount.GetValue(0, "FinancialAccount_Code"))
                        Dim AccountCodeEnd As String = CStr(tAccount.GetValue(tAccount.RowCount - 1, "FinancialAccount_Code"))
                        ' Balances are taken at the document's start date and are keyed by account
                        ' ID. Accounts missing from the table get no entry.
                        Dim BalancesByAccountID As Hashtable = GetFinancialAccountBalances(Company_ID, AccountCodeStart, AccountCodeEnd, CDate(Properties("FinancialDocument_Date").Value), "FAC")
                        If BalancesByAccountID IsNot Nothing AndAlso BalancesByAccountID.Count > 0 Then
                            Dim EntryNumber As Integer = 0
                            Dim CompanyCurrencyId As Long = GetCompanyCurrency()
                            Dim currencyIds As New List(Of Long)
                            ' The first pass collects the currency of every foreign-currency
                            ' account with a nonzero balance. A currency repeats when several
                            ' accounts share it.
                            For accountIndex = 0 To tAccount.RowCount - 1
                                Dim accountId = CLng(tAccount.GetValue(accountIndex, "FinancialAccount_ID"))
                                If BalancesByAccountID.ContainsKey(accountId) Then
                                    Dim accountCurrencyId As Long = CLng(tAccount.GetValue(accountIndex, "FinancialAccount_Currency_ID"))
                                    If accountCurrencyId <> CompanyCurrencyId AndAlso CDec(BalancesByAccountID(accountId)) <> 0D Then
                                        currencyIds.Add(accountCurrencyId)
                                    End If
                                End If
                            Next
                            Dim rateCorrections As IDictionary(Of Long, Decimal) = Nothing
                            ' The rate prompt is shown only on a visible form. Without a UI,
                            ' rateCorrections stays Nothing and items keep their default rates.
                            If Visible Then
                                Dim bCancel As Boolean = False
                                Try
                                    rateCorrections = PromptForCurrencyRateCorrections(currencyIds, bCancel)
                                Catch ex As Exception
                                    MsgBox("Failed to prompt for currency exchange rates: " & ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                    bCancel = True
                                End Try
                                If bCancel Then
                                    ' Leaving here skips Execute, so cancelling the rate dialog
                                    ' also discards the queued deletions and the existing entries
                                    ' stay in place.
                                    Exit Sub
                                End If
                            End If
                            ProgressBarVisible = True
                            ProgressBarPercent = 0
                            ' A new document is saved first so it has an ID that the new items can
                            ' reference.
                            If ID = 0 Then
                                Me.Save()
                            End If
                            ' Insert accounting entries for every account
                            Dim DebitId As Long = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                            Dim creditId As Long = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                            For accountIndex = 0 To tAccount.RowCount - 1
                                Dim accountId = CLng(tAccount.GetValue(accountIndex, "FinancialAccount_ID"))
                                If BalancesByAccountID.ContainsKey(accountId) Then
                                    Me.Application.Hourglass()
                                    ProgressBarText = EntryNumber & "/" & BalancesByAccountID.Count
                                    ' Shows progress scaled down by 20 points and floored at 0.
                                    ' For example, entry 5 of 10 shows 30 percent, and entry 0
                                    ' shows 0.
                                    ProgressBarPercent = Math.Max(0, 100 * EntryNumber / BalancesByAccountID.Count - 20)
                                    EntryNumber += 1
                                    Dim balance = CDec(BalancesByAccountID(accountId))
                                    ' Zero balances create no item but still advance the entry
                                    ' counter.
                                    If balance <> 0D Then
                                        Dim Item As BusinessItem = CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid, False)
                                        Item.Properties("FinancialDocumentItem_FinancialDocument_ID").ManagedValue = ID
                                        Dim accountTypeId As Long = CLng(tAccount.GetValue(accountIndex, "FinancialAccount_Type_Dimension_ID"))
                                        ' Amounts are stored as positive values and the side
                                        ' carries the sign. An asset balance of 500 is posted as a
                                        ' debit of 500 and -500 as a credit of 500. A liability of
                                        ' 250 is posted as a credit of 250 and -250 as a debit of
                                        ' 250.
                                        If accountTypeId = Constants.Finance.Dimensions.FinancialAccountTypeAsset.Id Then
                                            If balance > 0D Then
                                                Item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").ManagedValue = DebitId
                                            Else
                                                balance *= -1D
                                                Item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").ManagedValue = creditId
                                            End If
                                        ElseIf accountTypeId = Constants.Finance.Dimensions.FinancialAccountTypeLiability.Id Then
                                            If balance > 0D Then
                                                Item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").ManagedValue = creditId
                                            Else
                                                balance *= -1D
                                                Item.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").ManagedValue = DebitId
                                            End If
                                        End If
                                        Item.Properties("FinancialDocumentItem_FinancialAccount_ID").ManagedValue = accountId
                                        Item.Properties("FinancialDocumentItem_AmountDisplay").ManagedValue = balance
                                        Item.Properties("FinancialDocumentItem_Text").ManagedValue = GetCaptionByKey("Opening")
                                        ' The currency is read back from the item after its
                                        ' account is set. A corrected rate is applied only when
                                        ' the dialog returned a rate for that currency.
                                        Dim accountCurrencyId As Long = CLng(Item.Properties("FinancialDocumentItem_Currency_ID").Value)
                                        If rateCorrections IsNot Nothing AndAlso rateCorrections.ContainsKey(accountCurrencyId) Then
                                            Item.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = rateCorrections(accountCurrencyId)
                                        End If
                                        ' The item is written into the shared script rather than
                                        ' saved on its own, so it commits or fails together with
                                        ' the deletions.
                                        Item.SaveAndCloseToDBScript(DBS, False)
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ProgressBarText = GetCaptionByKey("DBScriptUpdateDatabase")
                    ' Writes all queued deletions and inserts in one transaction.
                    DBS.Execute()
                End Using
            Catch ex As Exception
                Me.Portal.Trace.Log("Failed to update accounting entries: " & ex.Message, Me)
                MsgBox("Failed to update accounting entries: " & ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Finally
                ' Runs on success, failure and early exit, so the progress bar and hourglass never
                ' stay on screen.
                ProgressBarVisible = False
                Me.Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Asks the user to confirm or correct exchange rates for the given currencies. It returns
        ''' Nothing with Cancel unchanged when the list is empty, Nothing with Cancel set to True
        ''' when the dialog is not confirmed, and otherwise the dialog's rates keyed by currency ID.
        ''' </summary>
        Private Function PromptForCurrencyRateCorrections(currencyIds As IList(Of Long), ByRef Cancel As Boolean) As IDictionary(Of Long, Decimal)
            Dim funcRet As IDictionary(Of Long, Decimal) = Nothing

            If currencyIds.Any Then
                ' Averages the input rate per currency over this document's current items, so the
                ' dialog proposes the rates used in the previous run.
                Dim SQLQuery As String = "SELECT FinancialDocumentItem_Currency_ID, AVG(FinancialDocumentItem_Input_CurrencyRate)" &
                    " FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID &
                    " GROUP BY FinancialDocumentItem_Currency_ID"
                Dim tCurrencyRate As Table = Portal.GetTable(SQLQuery)
                Dim currencyRatesModel = CType(CreateItem("46f75d15-8471-4440-bbe5-35534cb674a2", False), ExchangeRatesCorrectionDialog)
                currencyRatesModel.CompanyId = Me.CompanyId
                currencyRatesModel.Properties("Runtime_Company_ID").ReadOnly = True
                ' The rate date is the day before the period starts. For example, a document dated
                ' Jan 1 uses the rate of Dec 31.
                currencyRatesModel.ExchangeRateDate = CDate(Properties("FinancialDocument_Date").Value).AddDays(-1)
                currencyRatesModel.IsCompanyCrossRate = True
                currencyRatesModel.DialogText = "OpeningEntryExchangeRateDialogCaption"
                For Each currencyId As Long In currencyIds
                    currencyRatesModel.CurrencyIds.Add(currencyId)
                    Dim index As Integer = tCurrencyRate.GetRowIndex(currencyId, 0)
                    ' The ContainsKey check keeps a repeated currency from adding a second
                    ' prefilled value. Currencies not found among existing items get no prefill.
                    If index >= 0 AndAlso Not currencyRatesModel.CurrencyRateCorrections.ContainsKey(currencyId) Then
                        currencyRatesModel.CurrencyRateCorrections.Add(currencyId, CDec(tCurrencyRate.GetValue(index, 1)))
                    End If
                Next
                If currencyRatesModel.ShowDialog <> BusinessItem.BW2DialogResult.OK Then
                    funcRet = Nothing
                    Cancel = True
                Else
                    funcRet = currencyRatesModel.CurrencyRates
                End If
            End If

            Return funcRet
        End Function

        ''' <summary>
        ''' Reopens the period by setting the status property. The change reaches the database only
        ''' when the document is saved.
        ''' </summary>
        Private Sub UpdateAccountingPeriod()
            Properties("FinancialDocument_AccountingPeriod_Status_Dimension_ID").ManagedValue = m_PeriodInProcessID
        End Sub

        Private Sub CompleteAccountingPeriod()
            CheckDataComplete()

            Dim DateStart As Date = CDate(Properties("FinancialDocument_Date").Value)
            Dim DateEnd As Date = CDate(Properties("FinancialDocument_DateEnd").Value)
            Dim CompanyID As Long = CLng(Properties("FinancialDocument_Company_ID").Value)
            ' Shared filter for released documents of this company dated within the period. It
            ' feeds the two completion checks below, which test for released provisional documents
            ' and then for transitory documents that have no reversing document.
            Dim WhereFound As String = "FinancialDocument_Company_ID = " & CompanyID &
                " AND FinancialDocument_Date BETWEEN " & BusinessProperty.GetTimeStamp(DateStart, DateFormat.ShortDate) & " AND " & BusinessProperty.GetTimeStamp(DateEnd, DateFormat.ShortDate) &
                " AND FinancialDocument_Status_Dimension_ID = " & FinancialDocumentBase.FinancialDocumentStatus.ID.Released
            ' Check for Provisional Documents
            If CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpFinancialDocuments WHERE " & WhereFound & " AND FinancialDocument_Provisional=1")) > 0 Then
                ' A released provisional document in the period blocks completion, and the status
                ' stays unchanged.
                MsgBox("ProvisionalDocumentsExisting", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
            ElseIf CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM terpFinancialDocuments WHERE " & WhereFound & " AND FinancialDocument_Transitory = 1 AND NOT EXISTS (SELECT 1 FROM terpFinancialDocuments t WHERE t.FinancialDocument_TransitoryReversing_FinancialDocument_ID = terpFinancialDocuments.FinancialDocument_ID)")) > 0 Then
                ' Every transitory document in the period needs a document that points back to it
                ' as its reversal before the period can be completed.
                MsgBox("TransitoryDocumentsWithoutReversingDocumentsExist", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Else
                ' The status is set only after both checks pass. Like reopening, it changes the
                ' property without saving.
                Properties("FinancialDocument_AccountingPeriod_Status_Dimension_ID").ManagedValue = m_PeriodCompletedID
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the balance of the current entries, shows it in the info item in green when
        ''' it is zero and red otherwise, and then re-enables the save menus through CanSave. Errors
        ''' are swallowed, which leaves the previous value in place.
        ''' </summary>
        Private Sub RefreshDifference()
            Try
                Dim mnu As InfoMenuItem = CType(Menus("Difference"), InfoMenuItem)
                ' ID is used as a Decimal, so an unsaved document with ID 0 skips the query and
                ' shows a difference of 0.
                Dim Difference As Decimal = ID
                If Difference Then
                    ' Sums each company-currency amount multiplied by its account sign. Entries of
                    ' 1,000.00 and -1,000.00 after signing cancel out to 0, which means the
                    ' document balances.
                    Difference = CDec(Portal.GetSQLValue("SELECT SUM(FinancialDocumentItem_AmountCC*FinancialDocumentItem_FinancialAccountSign) FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID))
                End If
                mnu.CurrentCaption = GetCaptionByKey("Difference") & ": " & Difference.ToString("#,##0.00")
                If Difference = 0 Then
                    mnu.ForeColor = Color.Green
                Else
                    mnu.ForeColor = Color.Red
                End If
                ' Cached here so CanSave can answer without running the query again.
                m_diff = Difference
                mnu = Nothing
                Menus("MySaveAndClose").Enabled = CanSave()
                Menus("SaveAndNew_local").Enabled = CanSave()

            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Saving is allowed only while the last computed difference is exactly zero.
        ''' </summary>
        Protected Overloads Overrides Function CanSave() As Boolean
            Return m_diff = 0
        End Function


#End Region
    End Class
End Namespace
