' Builds a list of debtor accounts, one row per account, company site and currency, with negative
' open amounts. It trims that list on the client and sends reminders for the selected rows through
' a dunning service. When the result grid refreshes, FilterDocuments drops rows that have no
' dunning definition, are marked never-dun, fall below the amount threshold, or are still inside
' the wait after the last reminder or due date. "for N days" filter captions set that due-date
' margin. The current row restricts the clearing-payment grid and is stored in user settings, and
' the next refresh restores it.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Finance.Dunning
Imports Nortavex.BW2Client.Extensions

Namespace Financials.Debtors
Public Class OverviewRemindersNew
    Inherits BusinessSuiteBase
    Implements IMenuProvider
    Protected ts As New TraceSource("Business.Financials.Dunning")

#Region "Private members"

    ''' <summary>
    ''' Declared WithEvents so its SelectionChanged raises MenuChanged. It is assigned in OnLayout,
    ''' so GetMenus depends on OnLayout having run first.
    ''' </summary>
    Private WithEvents m_TGAccounts As TreeGrid

#End Region

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' The keys "Remind" and "AccountsToDunReport" are also used in the click handler, the
        ' context menu, GetMenus and GetSupportedMenuKeys, so renaming one means changing every
        ' place.
        Menus.Add("Remind", "Remind", "table_refresh", "")
        Menus("Remind").CustomData("RibbonProperties") = "group=processing;groupText=Processing"

        Menus.Add("AccountsToDunReport", "DebtorsToDunReport", "reporttemplate", "")
        Menus("AccountsToDunReport").CustomData("RibbonProperties") = "group=reportsmenu;groupText=Reports"
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        m_TGAccounts = Host.Control("TreeGridSearchResult")

        ' The "0=1" restriction keeps the clearing-payment grid empty until a row is current in
        ' the account grid. The selection handler then replaces it.
        CType(Host.Control("TGClearingPayment"), TreeGrid).SQLAdditionalRestrictions("REST") = "0=1"
        ' Falls back to 300 when no splitter position was stored. OnClose writes the position
        ' back.
        Host.SplitterPosVertical = UserSettings.GetIntegerOrDefault("SplitterVal", 300)
    End Sub

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
        ' Any failure while saving the setting is swallowed, so closing still reaches the base
        ' class.
        Try
            UserSettings.SetValue("SplitterVal", Host.SplitterPosVertical)
        Catch ex As Exception
        End Try
        MyBase.OnClose(cancel)
    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)
        ' The base handler always runs first. After that, only left clicks trigger the menu
        ' actions.
        If Button <> MouseButtons.Left Then Exit Sub
        Select Case sender.Key
            Case "Remind"
                Remind()
                Return
            Case "AccountsToDunReport"
                ' Creates the report template item from its fixed GUID and shows it.
                Dim Form = CreateItem("e7044848-2e97-4cb2-98f1-abd5a393d2aa", False) ' DebtorsToDun ReportTemplate
                Form.Show()
                Return
        End Select
    End Sub

    ''' <summary>
    ''' For each selected row, this loads the open documents for that account, site and currency and
    ''' passes them to DunDocuments. A failure in one row is logged and sets hasErrors, and the loop
    ''' then continues with the next row.
    ''' </summary>
    Private Sub Remind()

        Dim hasErrors As Boolean = False
        Try

            Application.Hourglass()
            Dim tg As TreeGrid = Host.Control("TreeGridSearchResult")
            Dim innerTable = tg.InnerTable

            ' Resolved once and reused for every selected row.
            Dim dunningService = Nortavex.ContainerFactory.GetItem(Of IDunningService)(Nothing)

            For row As Int32 = 0 To innerTable.RowCount - 1
                If Not innerTable.Rows.Selected(row) Then
                    Continue For
                End If
                Try
                    Dim accountID = CLng(innerTable.GetValue(row, "Account_ID"))
                    Dim companyID = CLng(innerTable.GetValue(row, "SalesDocument_Company_ID"))
                    Dim companySiteID = CLng(innerTable.GetValue(row, "SalesDocument_CompanySite_ID"))
                    Dim currencyID = CLng(innerTable.GetValue(row, "SalesDocument_Currency_ID"))

                    ' ReplaceSQL expands the [{...}] templates below. Zero-amount documents are
                    ' excluded. The company ID is not part of the filter and is only passed in
                    ' DunningParameters.
                    Dim whereStr = $"[{{SQLTemplate.SalesDocuments.SelectSalesDocumentsStandard}}]
WHERE ([{{SQLTemplate.SalesDocuments.WhereDebtorsRemindingGroup}}])
AND ([{{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}}])
AND SalesDocument_AmountTotal <> 0 AND SalesDocument_Account_ID = {accountID} AND SalesDocument_CompanySite_ID={companySiteID} AND SalesDocument_Currency_ID={currencyID}"

                    ' When the registry flag is set, only documents without a due date or due up
                    ' to the database server's current time are reminded.
                    If Nortavex.Business.Constants.Sales.Registry.RemindOnlyIfDue.Value Then
                        whereStr &= " AND (SalesDocument_DateDue IS NULL OR SalesDocument_DateDue <= GETDATE())"
                    End If

                    ' Oldest first. Because of this order, the backwards loop below takes the
                    ' contact of the newest document that has one. For example, contacts 0, 7, 0
                    ' in date order give 7. If every document has contact 0, the value stays 0.
                    whereStr &= " ORDER BY SalesDocument_Date"


                    whereStr = ReplaceSQL(whereStr, True, Nothing, False)
                    Dim Documents = Portal.GetTable(whereStr)

                    ' Rows with no matching documents are skipped quietly and are not counted as
                    ' errors.
                    If Documents.RowCount = 0 Then
                        Continue For
                    End If

                    Dim accountContactId As Int64 = 0
                    For row2 As Int32 = Documents.RowCount - 1 To 0 Step -1
                        accountContactId = CType(Documents.GetValue(row2, "SalesDocument_AccountContact_ID"), Int64)
                        If accountContactId <> 0 Then Exit For
                    Next

                    Dim dunningParams = New DunningParameters(companyID, companySiteID, accountID, currencyID, Portal.User.ID, accountContactId)

                    ' Each document is passed as its ID, BOID and debtor relation GUID, in the
                    ' date order of the query.
                    dunningService.DunDocuments(dunningParams,
                                                Documents.GetTableRows().Select(
                                                Function(r)
                                                    Return New DocumentToDun(
                                                    r.AsInt64("SalesDocument_ID"),
                                                    r.AsInt64("SalesDocument_BOID"),
                                                    r.AsString("SalesDocument_DebtorRelationGuid"))
                                                End Function).ToList())

                Catch ex As Exception
                    hasErrors = True
                    Portal.Trace.Log(ex, Me)
                End Try
            Next

            ' The refresh raises RefreshingData again, so FilterDocuments re-checks every row
            ' against the data after dunning.
            tg.RefreshData()

        Catch ex As Exception
            hasErrors = True
            Portal.Trace.Log(ex, Me)
        Finally
            Application.EndHourglass()
            ' The message is in Finally, so it also appears when an exception escapes the row
            ' loop.
            If hasErrors Then
                ShowInformation(Of IInteractive)("ErrorOnReminding", "Prime", True, Nothing)
            Else
                ShowInformation(Of IInteractive)("FinishReminding", "Prime", False, Nothing)
            End If
        End Try

    End Sub


    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        If sender.Name = "TreeGridSearchResult" Then
            Select Case e.Name
                Case "OnShowContextMenu"
                    ' Link cells keep their default menu. Every other row gets a menu containing
                    ' only Remind.
                    If CType(e, TreeGrid.OnShowContextMenu).IsLink Then Exit Select
                    Dim mnbr As New MenuBar
                    mnbr.Add(Menus("Remind"))
                    CType(sender, TreeGrid).RowContextMenu = mnbr
                    e.Handled = True
                Case "OnFilterMatching"
                    Dim evt = CType(e, TreeGrid.OnFilterMatching)
                    ' Filters with an empty Key are marked handled and non-matching. Keyed filters
                    ' go to the default handling.
                    If evt.Key <> "" Then Exit Select
                    evt.Handled = True
                    evt.IsMatching = False
                Case "RefreshingData"
                    Dim tg As TreeGrid = sender
                    ' The due-date margin comes from filter captions that contain "for". Removing
                    ' "for", "days" and "day" turns "For 30 days" into " 30 ", which CInt reads as
                    ' 30, giving daysdue 29. With several such captions the largest wins. "days"
                    ' must be removed before "day", or an "s" would be left behind.
                    Dim daysdue = 0
                    For Each filter As SimpleSQLFilter In tg.FilterToolbar.SelectedFilters
                        Dim daysdueIsSelected = filter.CaptionKey
                        If daysdueIsSelected = "" Then Continue For
                        If InStr(daysdueIsSelected, "for", CompareMethod.Text) > 0 Then
                            daysdueIsSelected = Replace(daysdueIsSelected, "for", "", , , CompareMethod.Text)
                            daysdueIsSelected = Replace(daysdueIsSelected, "days", "", , , CompareMethod.Text)
                            daysdueIsSelected = Replace(daysdueIsSelected, "day", "", , , CompareMethod.Text)
                            daysdue = Math.Max(daysdue, CInt(daysdueIsSelected) - 1)
                        End If
                    Next
                    With CType(e, TreeGrid.RefreshingData)
                        Dim t As Table = .Table
                        ' The saved selection is restored before filtering. If FilterDocuments
                        ' deletes the selected row, DeleteRow moves the selection to row 0.
                        SetCurrentRowByUserSetting(t)
                        FilterDocuments(t, daysdue)
                        ' Lets menu hosts query GetMenus again, because the Remind entry depends
                        ' on there being a current row.
                        RaiseEvent MenuChanged(Me, EventArgs.Empty)
                    End With
                    e.Handled = True
                Case "SelectionChanged", "AfterRefreshingData"
                    Dim tg As TreeGrid = sender
                    Dim row = tg.InnerTable.CurrentRowIndex

                    Dim tgcp = CType(Host.Control("TGClearingPayment"), TreeGrid)
                    ' With no current row, the clearing-payment grid goes back to the empty
                    ' restriction.
                    If row < 0 Then
                        tgcp.SQLAdditionalRestrictions("REST") = "0=1"
                    Else
                        Dim AccountId As Int64 = tg.InnerTable.GetValue(row, "Account_ID")
                        Dim CurrencyPKey As Int64 = tg.InnerTable.GetValue(row, "SalesDocument_Currency_ID")
                        Dim CompanySiteId As Int64 = tg.InnerTable.GetValue(row, "SalesDocument_CompanySite_ID")
                        ' Shows clearing payments for the same account, site and currency as the
                        ' current row. The selection is also saved for the next refresh.
                        tgcp.SQLAdditionalRestrictions("REST") = $"SalesDocument_Account_ID={AccountId} AND SalesDocument_CompanySite_ID={CompanySiteId} AND SalesDocument_Currency_ID={CurrencyPKey}"
                        SaveUserSettings()
                    End If
                    tgcp.RefreshData()

            End Select
        End If

        MyBase.OnControlEvent(sender, e)
    End Sub

    ''' <summary>
    ''' Walks backwards so that deleting a row never shifts rows not yet visited. The four lookup
    ''' tables hold, per account, site and currency, the last date of documents in a configured
    ''' business-object group and the earliest due date among negative-balance documents. They also
    ''' hold every reminder level, and each dunning definition with its per-currency minimum amount
    ''' and highest reminder order.
    ''' </summary>
    Private Sub FilterDocuments(t As Table, daysdue As Int32)

        Dim tabs As Table() = GetTables("SELECT SalesDocument_Account_ID,SalesDocument_CompanySite_ID, SalesDocument_Currency_ID, MAX(SalesDocument_Date) AS MaxReminderDate FROM terpSalesDocuments WHERE SalesDocument_BOID IN (" & Portal.ConfigurationInfo.BusinessObjectGroupInfos("695f9fd1-7023-44ae-b061-05735e958d6e").MembersID & ") AND [{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}] GROUP BY SalesDocument_Account_ID, SalesDocument_CompanySite_ID, SalesDocument_Currency_ID",
                                        "SELECT SalesDocument_Account_ID,SalesDocument_CompanySite_ID, SalesDocument_Currency_ID, MIN(SalesDocument_DateDue) AS MinDateDue FROM terpSalesDocuments WHERE [{SQLTemplate.SalesDocuments.WhereDebtorsRemindingNegativeSaldo}] AND [{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}] GROUP BY SalesDocument_Account_ID, SalesDocument_CompanySite_ID, SalesDocument_Currency_ID",
                                        "SELECT * FROM terpSalesReminders",
                                        "SELECT Dunning_ID, Dunning_NeverDun, MaxOrder, DunningAmount_Currency_ID, DunningAmount_Amount FROM terpDunnings LEFT JOIN terpDunningsAmounts ON DunningAmount_Dunning_ID = Dunning_ID LEFT JOIN (SELECT SalesReminder_Dunning_ID, MAX(SalesReminder_Order) AS MaxOrder FROM terpSalesReminders GROUP BY SalesReminder_Dunning_ID) tDunningOrders ON tDunningOrders.SalesReminder_Dunning_ID = Dunning_ID")

        Dim c As Integer
        Dim mki As MultiKeyIndex = tabs(0).GetMultiKeyIndex("SalesDocument_Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID")
        Dim mki2 As MultiKeyIndex = tabs(1).GetMultiKeyIndex("SalesDocument_Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID")
        Dim mki3 As MultiKeyIndex = tabs(2).GetMultiKeyIndex("SalesReminder_Dunning_ID", "SalesReminder_Order")
        Dim mki4 As MultiKeyIndex = tabs(3).GetMultiKeyIndex("Dunning_ID", "DunningAmount_Currency_ID")

        For row As Int32 = t.RowCount - 1 To 0 Step -1

            'Credit Documents not reminded
            If CDec(t.GetValue(row, "SD_Amount")) >= 0 Then
                DeleteRow(t, row)
                Continue For
            End If

            ' dunID holds the company site ID and serves as the site part of the lookup keys
            ' below.
            Dim dunID = CLng(t.GetValue(row, "SalesDocument_CompanySite_ID"))
            ' The dunning definition is taken from the account if set, otherwise from the company
            ' of the site, and otherwise from a registry default.
            Dim dunPersonID As Int64 = t.GetValue(row, "Account_Sales_Remind_Dimension_ID")
            If dunPersonID = 0 Then
                Dim companyID As Long = Portal.Cache.GetItemID(dunID, "[{CompanySite_Company_ID}]")
                dunPersonID = Portal.Cache.GetItemID(companyID, "[{Company_Sales_Remind_Dimension_ID}]")
            End If
            If dunPersonID = 0 Then
                dunPersonID = Portal.GetItemIDbyGUID(Portal.RegistryEntry("ee0296bf-b4b0-473e-bba5-069f7dae5232"))
            End If
            Dim currencyId As Int64 = t.GetValue(row, "SalesDocument_Currency_ID")
            Dim totalMax As Decimal = 0
            ' Looks first for the row with the currency's minimum amount. Without one, any row of
            ' that definition is used and the threshold stays 0.
            Dim r3 = mki4.GetRowIndex(New Object() {dunPersonID, currencyId})
            If r3 >= 0 Then
                totalMax = CDec(tabs(3).GetValue(r3, "DunningAmount_Amount"))
            Else
                r3 = tabs(3).GetRowIndex(dunPersonID, "Dunning_ID")
            End If
            ' For example, with a threshold of 50, SD_Amount -30 is removed because 50 > 30, while
            ' -80 stays.
            If r3 = -1 OrElse CBool(tabs(3).GetValue(r3, "Dunning_NeverDun")) OrElse totalMax > Math.Abs(CDec(t.GetValue(row, "SD_Amount"))) Then
                DeleteRow(t, row)
                Continue For
            End If

            Dim accountId = CLng(t.GetValue(row, "Account_ID"))
            ' DunCount is capped at the highest order the definition has levels for. For example,
            ' 5 reminders against a MaxOrder of 3 uses the days of level 3.
            Dim DunCount As Integer = CInt(t.GetValue(row, "MaxReminderCount"))

            'remindround
            If DunCount > 0 Then
                Dim r As Integer
                r = CInt(tabs(3).GetValue(r3, "MaxOrder"))
                If DunCount > r Then
                    DunCount = r
                End If
                Dim daystoadd As Integer = 0
                ' The days to wait for that level. This stays 0 when the level has no row.
                r = mki3.GetRowIndex(dunPersonID, DunCount)
                If r > -1 Then
                    daystoadd = tabs(2).GetValue(r, "SalesReminder_Days")
                End If

                'If day of last document + days to add is large or equals than today, delete row
                c = mki.GetRowIndex(accountId, dunID, currencyId)
                If c > -1 Then
                    Dim dt As DateTime = CDate(tabs(0).GetValue(c, "MaxReminderDate"))
                    ' Example with a 14-day wait: if the last date was 10 days ago, DateDiff gives
                    ' -4 and the row is removed. At 14 days it gives 0 and the row is still
                    ' removed. From 15 days on, the row stays.
                    If DateDiff(DateInterval.Day, dt.AddDays(daystoadd), Date.Today) <= 0 Then
                        DeleteRow(t, row)
                        Continue For
                    End If
                Else
                    ' Without a last date for the key, the row is kept and the due-date check
                    ' below is skipped.
                    Continue For
                End If
            End If

            'duedate
            'If day of last overdue document + daysdue is greate than today, delete row
            c = mki2.GetRowIndex(accountId, dunID, currencyId)
            If c > -1 Then
                Dim dt As DateTime = CDate(tabs(1).GetValue(c, "MinDateDue"))
                ' The oldest due date must be more than daysdue days past. With daysdue 29, a due
                ' date 20 days ago gives -9 and the row is removed, while one 30 days ago gives 1
                ' and the row stays. With daysdue 0, a document due today is removed.
                If DateDiff(DateInterval.Day, dt, Date.Today.AddDays(-daysdue)) <= 0 Then
                    DeleteRow(t, row)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' The selection flag is read before deleting. If the removed row was selected and rows remain,
    ''' row 0 becomes selected so the grid keeps a selection.
    ''' </summary>
    Private Sub DeleteRow(t As Table, i As Int32)
        If t Is Nothing Then Exit Sub
        Dim sel = t.Rows.Selected(i)
        t.DeleteRow(i)
        If Not sel Then Exit Sub
        If t.RowCount <= 0 Then Exit Sub
        t.Rows.Selected(0) = True
    End Sub


    ''' <summary>
    ''' Stores the first selected row as "account;site;currency". Errors are ignored, so a failed
    ''' save leaves the previous value.
    ''' </summary>
    Private Sub SaveUserSettings()
        Try
            Dim t As Table = CType(Host.Control("TreeGridSearchResult"), TreeGrid).InnerTable
            If t.RowCount > 0 Then
                Dim selectedrow As Integer = -1
                For i = 0 To t.RowCount - 1
                    If t.Rows(i).Selected Then
                        selectedrow = i
                        Exit For
                    End If
                Next
                If selectedrow > -1 Then
                    Dim AccountId As Long = CLng(t.GetValue(selectedrow, "Account_ID"))
                    Dim CompanySiteId As Long = CLng(t.GetValue(selectedrow, "SalesDocument_CompanySite_ID"))
                    Dim CurrencyId As Long = CLng(t.GetValue(selectedrow, "SalesDocument_Currency_ID"))
                    UserSettings.SetValue("Selected", AccountId & ";" & CompanySiteId & ";" & CurrencyId)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An empty setting, or a stored key no longer in the table, selects row 0. A malformed value
    ''' throws inside the Try and leaves the selection unchanged.
    ''' </summary>
    Private Sub SetCurrentRowByUserSetting(t As Table)
        Try
            If t.RowCount <= 0 Then Exit Sub
            Dim rcs As String = UserSettings.GetString("Selected")
            If rcs = "" Then
                t.Rows.Selected(0) = True
                t.CurrentRowIndex = 0
                Exit Sub
            End If
            Dim rcss() As String = rcs.Split(";")
            Dim AccountId As Long = CLng(rcss(0))
            Dim CompanySiteId As Long = CLng(rcss(1))
            Dim CurrencyId As Long = CLng(rcss(2))
            Dim r As Integer = t.GetMultiKeyIndex({"Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID"}).GetRowIndex(AccountId, CompanySiteId, CurrencyId)
            If r > -1 Then
                t.Rows.Selected(r) = True
                t.CurrentRowIndex = r
            Else
                t.Rows.Selected(0) = True
                t.CurrentRowIndex = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Created, updated and deleted events all go through the same refresh check.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As BusinessObjectInfo)
        RefreshGridsOnServerEvent(boi)
    End Sub

    Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
        RefreshGridsOnServerEvent(boi)
    End Sub

    Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)
        RefreshGridsOnServerEvent(boi)
    End Sub

    Private Sub RefreshGridsOnServerEvent(boi As BusinessObjectInfo)
        ' Only business objects in the dunning notice document group invalidate both grids. Other
        ' events are ignored.
        If Nortavex.Business.Constants.Finance.Groups.DebtorDunningNoticeDocuments.IsMember(boi.ID) Then
            DirectCast(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
            DirectCast(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
        End If
    End Sub

    Public Overrides Function GetMenuProvider() As IMenuProvider
        Return Me
    End Function

#Region "IMenuProvider"
    Private Sub m_TreeGrid_SelectionChanged(sender As Control) Handles m_TGAccounts.SelectionChanged
        RaiseEvent MenuChanged(Me, EventArgs.Empty)
    End Sub

    Public Function GetMenus() As IEnumerable(Of MenuItem) Implements IMenuProvider.GetMenus
        ' A closed item throws a cancelled exception instead of returning menus.
        If IsClosed Then Throw New BW2CancelledException("Item was closed", Nothing)

        Dim col As New List(Of MenuItem)
        ' Remind is offered whenever a row is current. The action itself acts on every selected
        ' row.
        If Me.m_TGAccounts.InnerTable.CurrentRowIndex > -1 Then
            col.Add(Me.Menus("Remind"))
        End If
        col.Add(Me.Menus("AccountsToDunReport"))
        Return col
    End Function

    Public Event MenuChanged(sender As Object, e As EventArgs) Implements IMenuProvider.MenuChanged

    ''' <summary>
    ''' These keys must match the menus added in OnCreate.
    ''' </summary>
    Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
        Return {"Remind", "AccountsToDunReport"}
    End Function

    Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
        Return BusinessObject.GUID
    End Function
#End Region

End Class
End Namespace
