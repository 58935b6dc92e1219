' Implements a financial transfer screen where the user picks companies, a date range and
' debtor/creditor flags, previews the matching sales, purchase and expense-report documents in
' tree grids, and then sends them to the general ledger transfer service. Property changes and
' company selection changes both go through UpdatePreview, which compares the inputs against the
' Preview fields and rebuilds the grids only when something differs. The Transfer menu first
' checks posting-period permission for each selected company. It then hides the form, counts the
' documents, asks for confirmation and runs the transfer as a background process. Server events
' about opening documents invalidate all five preview grids.
Namespace Financials
Public Class Transfer
    Inherits FinancialsBase

    ''' <summary>
    ''' Inputs of the last rebuilt preview, compared in UpdatePreview to skip needless grid
    ''' refreshes. The date fields start at the default Date, so the first visible preview differs
    ''' from the initial property values and rebuilds.
    ''' </summary>
    Dim PreviewDateFrom As Date
    Dim PreviewDateTo As Date
    Dim PreviewTransferDebtors As Boolean
    Dim PreviewTransferCreditors As Boolean
    ''' <summary>
    ''' Holds the sorted company IDs of the last preview, or the single placeholder element set for
    ''' an empty selection.
    ''' </summary>
    Dim PreviewCompanyIds As Long() = Array.Empty(Of Long)()

#Region "OnItemEvents"

    ''' <summary>
    ''' Registers the Transfer menu and the runtime properties that drive both the preview and the
    ''' transfer. The range defaults to 1 January of the current year through today, with both
    ''' debtor and creditor transfer enabled.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        Menus.Add("Transfer", "Transfer", "filetransfer")
        Me.Properties.Add("Runtime_UpToDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True).Value = Date.Today
        Me.Properties.Add("Runtime_FromDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True).Value = New Date(Date.Today.Year, 1, 1)
        Me.Properties.Add("Runtime_TransferDebtors", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
        Me.Properties.Add("Runtime_TransferCreditors", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True).Value = True
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()
        Me.Host.ToolBar.Add(Me.Menus("Transfer"), True)
    End Sub

    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Select Case sender.Name
            ' The history entry reflects both invalid grids together, whichever one raised the
            ' event. A row in either grid adds the entry, and the entry is removed only when both
            ' are empty.
            Case "TGDebtorsInvalid", "TGCreditorsInvalid"
                Select Case e.Name
                    Case "AfterRefreshingData"
                        Dim Invalid = False
                        If DirectCast(Host.Control("TGDebtorsInvalid"), BW2Browser.Controls.TreeGrid).InnerTable.RowCount > 0 Then
                            Invalid = True
                        ElseIf DirectCast(Host.Control("TGCreditorsInvalid"), BW2Browser.Controls.TreeGrid).InnerTable.RowCount > 0 Then
                            Invalid = True
                        End If
                        If Invalid Then
                            Host.AddHistoryEntry("InvalidDocuments", GetCaptionByKey("CheckInvalidDocuments"), "msgbox2")
                        Else
                            Host.RemoveHistoryEntry("InvalidDocuments")
                        End If
                End Select

            Case "TGCompanies"
                Select Case e.Name
                    ' Changing the company selection has to rebuild the preview, because the
                    ' company IDs are part of every grid's restriction.
                    Case "SelectionChanged"
                        UpdatePreview()
                End Select
        End Select
    End Sub

    Protected Overrides Sub OnMenuItemClick(Key As String, button As MouseButtons)
        MyBase.OnMenuItemClick(Key, button)
        Select Case Key
            Case "Transfer"
                Dim SelectedCompanyIDs = DirectCast(Host.Control("TGCompanies"), BW2Browser.Controls.TreeGrid).GetSelectedIDs()
                ' Every selected company must have General Ledger posting-period permission for
                ' the whole from/up-to range. The permission service is resolved again for each
                ' company.
                Dim hasPermissions = SelectedCompanyIDs.All(Function(x) Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.PostingPeriod.IPostingPeriodPermissionService)().HasPermission(Nortavex.Business.Finance.PostingPeriod.PostingPeriodPermissions.GeneralLedger, Properties("Runtime_FromDate").ValueAsDateTime, Properties("Runtime_UpToDate").ValueAsDateTime, x, 0))
                If hasPermissions Then
                    ' Close runs in the Finally block, so the form is closed after
                    ' TransferDocuments in every case. That includes an exception, no documents
                    ' found, and the user answering No.
                    Hide()
                    Try
                        TransferDocuments(SelectedCompanyIDs)
                    Finally
                        Me.Close()
                    End Try
                Else
                    ' Without permission nothing is hidden or closed, and the form stays open
                    ' after the message.
                    ShowInformation(Of BW2Browser.IInteractive)("NoBookingCauseOfLimitation", "Prime")
                End If
        End Select
    End Sub

    Private Sub TransferDocuments(compIDs As Long())
        Dim count As Integer
        Dim solandtabls() As BW2Browser.Tools.Table
        Dim sql(2) As String
        ' Only companies with both a tax and a currency rounding-difference account set contribute
        ' documents. Applies to all three queries.
        Dim sqlCondition = " AND Company_TaxRoundingDiff_FinancialAccount_ID IS NOT NULL AND Company_CurrencyRoundingDiff_FinancialAccount_ID IS NOT NULL "
        Dim fromDate As String = Properties("Runtime_FromDate").GetValueSQL()
        Dim toDate As String = Properties("Runtime_UpToDate").GetValueSQL()
        ' "Prefix" is a placeholder replaced per table, so Replace("Prefix", "Sales") yields
        ' SalesDocument_Date.
        Dim condDate = " AND (PrefixDocument_Date BETWEEN " & fromDate & " AND " & toDate & ")"
        sql(0) = ReplaceSQL("SELECT SalesDocument_ID, SalesDocument_BOID FROM terpSalesDocuments " +
                "LEFT JOIN terpSalesDocumentsItems ON SalesDocumentItem_ID=SalesDocument_ID " +
                "JOIN terpCompanies ON SalesDocument_Company_ID=Company_ID " +
                "LEFT JOIN terpAccounts ON SalesDocument_Account_ID=Account_ID " +
                "WHERE [{SQLTemplate.SalesDocuments.WhereTransferable}] " +
                "AND SalesDocument_Company_ID IN (" & String.Join(",", compIDs) & ") " +
                "AND [{SQLTemplate.SalesDocuments.WhereInTransferPeriod}] " & condDate.Replace("Prefix", "Sales") & sqlCondition +
                " ORDER BY SalesDocument_Date, SalesDocument_BOID, SalesDocument_Number")
        sql(1) = ReplaceSQL("SELECT PurchaseDocument_ID, PurchaseDocument_BOID FROM terpPurchaseDocuments " +
                "LEFT JOIN terpPurchaseDocumentsItems ON PurchaseDocumentItem_ID=PurchaseDocument_ID " +
                "JOIN terpCompanies ON PurchaseDocument_Company_ID=Company_ID " +
                "LEFT JOIN terpAccounts ON PurchaseDocument_Account_ID=Account_ID " +
                "WHERE [{SQLTemplate.PurchaseDocuments.WhereTransferable}] " +
                "AND PurchaseDocument_Company_ID IN (" & String.Join(",", compIDs) & ") " +
                "AND [{SQLTemplate.PurchaseDocuments.WhereInTransferPeriod}] " & condDate.Replace("Prefix", "Purchase") & sqlCondition +
                " ORDER BY PurchaseDocument_Date, PurchaseDocument_BOID, PurchaseDocument_Number")
        ' Expense reports are purchase documents joined to terpExpensesReports. ExpenseCount
        ' counts a report's expenses that have no financial transfer ID, and the EXISTS clause
        ' drops reports where that count would be zero.
        sql(2) = ReplaceSQL("SELECT PurchaseDocument_ID, PurchaseDocument_BOID, " +
                "(SELECT COUNT(1) FROM terpExpenses WHERE Expense_ExpenseReport_ID = PurchaseDocument_ID AND Expense_FinancialTransfer_ID IS NULL) AS ExpenseCount " +
                "FROM terpPurchaseDocuments JOIN terpExpensesReports ON ExpenseReport_ID = PurchaseDocument_ID " +
                "JOIN terpCompanies ON PurchaseDocument_Company_ID=Company_ID " +
                "WHERE [{SQLTemplate.ExpenseReports.WhereTransferable}] " +
                "AND PurchaseDocument_Company_ID IN (" & String.Join(",", compIDs) & ") " +
                "AND [{SQLTemplate.PurchaseDocuments.WhereInTransferPeriod}] " & condDate.Replace("Prefix", "Purchase") & sqlCondition +
                " AND EXISTS (SELECT 1 FROM terpExpenses WHERE Expense_ExpenseReport_ID = PurchaseDocument_ID AND Expense_FinancialTransfer_ID IS NULL)" +
                " ORDER BY PurchaseDocument_Date, PurchaseDocument_BOID, PurchaseDocument_Number")

        ' A disabled flag replaces its queries with always-empty ones instead of removing them, so
        ' GetTables still returns three tables at fixed indices. The replacement queries lack the
        ' BOID and ExpenseCount columns, but with no rows those columns are never read.
        If Not CBool(Properties("Runtime_TransferDebtors").Value) Then
            sql(0) = "SELECT SalesDocument_ID FROM terpSalesDocuments WHERE 0=1"
        End If
        If Not CBool(Properties("Runtime_TransferCreditors").Value) Then
            sql(1) = "SELECT PurchaseDocument_ID FROM terpPurchaseDocuments WHERE 0=1"
            sql(2) = "SELECT PurchaseDocument_ID FROM terpPurchaseDocuments WHERE 0=1"
        End If

        solandtabls = GetTables(sql)

        ' The total counts debtor and creditor documents, but for expense reports it counts
        ' untransferred expenses rather than reports. For example, 3 sales rows, 2 purchase rows
        ' and reports with 4 and 1 expenses give 10.
        count = solandtabls(0).RowCount + solandtabls(1).RowCount
        For cmpLoop = 0 To solandtabls(2).RowCount - 1
            count += CInt(solandtabls(2).GetValue(cmpLoop, "ExpenseCount"))
        Next

        If count = 0 Then
            MsgBox("NoDocumentsToTransfer")
            Exit Sub
        End If

        ' The message receives the overall count plus the debtor and creditor document counts;
        ' expenses appear only inside the total.
        Dim hs As New Hashtable : hs("Count") = CStr(count) : hs("CountDebtors") = CStr(solandtabls(0).RowCount) : hs("CountCreditors") = CStr(solandtabls(1).RowCount)
        If MsgBox("FinancialTransferDocumentCounts", "FinancialTransferDocument", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, hs) = BW2Browser.Forms.MessageBoxButton.No Then
            ' Returning here skips the background process entirely; the caller's Finally still
            ' closes the form.
            Return
        End If

        Dim bgSettings = New Nortavex.BW2Client.Extensions.BackgroundProcessSettings
        bgSettings.Title = GetCaptionByKey("FinancialTransferDocument")
        bgSettings.IsAllowCancel = True
        bgSettings.IsAskOnCancel = True
        bgSettings.KeepOpenOptions = BW2Browser.BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed Or BW2Browser.BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed

        ' Everything below runs inside the background process, capturing solandtabls and count
        ' from this method.
        Me.ExecuteAsBackgroundProcess(bgSettings, Sub(backgroundProcess As BW2Browser.IBackgroundProcess)
                                                      backgroundProcess.OnProgressChanged(New Nortavex.ProgressEventArgs(0, count, String.Empty))
                                                      ' Adapts the service's progress callback to the
                                                      ' process display. Percent is multiplied by 100, so
                                                      ' it is treated as a fraction between 0 and 1.
                                                      Dim progressToolCall = DirectCast(Sub(args As Nortavex.ProgressEventArgs)
                                                                                            backgroundProcess.SetProgressPercent(args.Percent * 100)
                                                                                            backgroundProcess.SetProgressText(args.Message)
                                                                                        End Sub, Action(Of Nortavex.ProgressEventArgs))

                                                      ' Each row becomes an ItemUniqueId built from the
                                                      ' document ID and its business object ID, which is
                                                      ' the form the service's AddDocuments receives.
                                                      Dim salesDocumentsIds = solandtabls(0).GetTableRows().Select(Function(r) New Nortavex.ObjectModel.ItemUniqueId(Convert.ToInt64(r("SalesDocument_ID")), Convert.ToInt64(r("SalesDocument_BOID")))).ToList()
                                                      Dim purchaseDocumentsIds = solandtabls(1).GetTableRows().Select(Function(r) New Nortavex.ObjectModel.ItemUniqueId(Convert.ToInt64(r("PurchaseDocument_ID")), Convert.ToInt64(r("PurchaseDocument_BOID")))).ToList()
                                                      Dim expenseReportsIds = solandtabls(2).GetTableRows().Select(Function(r) New Nortavex.ObjectModel.ItemUniqueId(Convert.ToInt64(r("PurchaseDocument_ID")), Convert.ToInt64(r("PurchaseDocument_BOID")))).ToList()

                                                      Dim transferService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.Transfer.IGeneralLedgerTransferService)()
                                                      ' The parameters take the up-to date and both flags
                                                      ' but not the from date. The from date only limits
                                                      ' which documents the queries above selected.
                                                      Dim parameters = New Nortavex.Business.Finance.Transfer.GeneralLedgerTransferParameters(Me.Properties("Runtime_UpToDate").ValueAsDateTime, Me.Properties("Runtime_TransferDebtors").ValueAsBoolean, Me.Properties("Runtime_TransferCreditors").ValueAsBoolean)
                                                      parameters.AddDocuments(salesDocumentsIds)
                                                      parameters.AddDocuments(purchaseDocumentsIds)
                                                      parameters.AddDocuments(expenseReportsIds)
                                                      ' Passing the process's cancellation token lets the
                                                      ' cancel option enabled in bgSettings reach the
                                                      ' service.
                                                      Dim result = transferService.Transfer(parameters, progressToolCall, backgroundProcess.CancellationToken)

                                                      ' Overwrites the last callback progress with the
                                                      ' service's final totals.
                                                      Me.ShowProgress(backgroundProcess, result.TotalCount, result.TransferredCount, result.FailedCount)
                                                  End Sub)
    End Sub

    ''' <summary>
    ''' Failed documents count as processed for the percentage. For example, total 10 with 7
    ''' transferred and 1 failed gives 80. The second info line is set only when something failed.
    ''' </summary>
    Private Sub ShowProgress(backgroundProcess As BW2Browser.IBackgroundProcess, total As Integer, transferred As Integer, failed As Integer)
        backgroundProcess.SetInfoLine1(String.Format("{0} / {1}", transferred, total))
        If failed > 0 Then
            backgroundProcess.SetInfoLine2(GetCaptionByKey("Failed") + ": " + CStr(failed))
        End If

        backgroundProcess.SetProgressPercent(CDbl(transferred + failed) / total * 100)
        backgroundProcess.SetProgressText($"Transferred {transferred} / {total}. Failed: {failed}")
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        If sender.Name = "Runtime_FromDate" Then
            ' Keeps the range ordered by pulling the up-to date forward to equal a from date that
            ' moved past it. An empty from date is left alone.
            If Not sender.IsEmpty AndAlso CDate(sender.Value) > CDate(Me.Properties("Runtime_UpToDate").Value) Then
                Me.Properties("Runtime_UpToDate").Value = sender.Value
            End If
        End If

        ' Every runtime property feeds the preview, so any of them changing re-runs the change
        ' check in UpdatePreview.
        If sender.Name.StartsWith("Runtime_") Then
            UpdatePreview()
        End If
    End Sub

    Private Sub UpdatePreview()
        ' Skipped while hidden, so calls made before the form is shown or after Hide in the
        ' transfer do not touch the grids.
        If Not Visible Then Exit Sub
        Dim selectedCompanyIds As Long() = DirectCast(Host.Control("TGCompanies"), BW2Browser.Controls.TreeGrid).GetSelectedIDs()
        ' Sorting makes the comparison independent of the order in which companies were selected.
        Dim newCompaniesSelection As Long() = selectedCompanyIds.OrderBy(Function(x) x).ToArray()

        ' The grids are rebuilt only when the companies, the dates or the debtor and creditor flags
        ' differ from the last preview.
        If Not PreviewCompanyIds.SequenceEqual(newCompaniesSelection) OrElse PreviewDateFrom <> Properties("Runtime_FromDate").ValueAsDateTime OrElse PreviewDateTo <> Properties("Runtime_UpToDate").ValueAsDateTime OrElse PreviewTransferDebtors <> Properties("Runtime_TransferDebtors").ValueAsBoolean OrElse PreviewTransferCreditors <> Properties("Runtime_TransferCreditors").ValueAsBoolean Then
            'Companies, dates or flags changed
            If Not newCompaniesSelection.Any() Then 'No selection - Show nothing
                ' An empty selection becomes a one-element array holding 0, so the IN list below
                ' is never empty. Because this array then differs from a later empty selection,
                ' each empty-selection update rebuilds again.
                newCompaniesSelection = New Long(0) {}
            End If

            PreviewDateFrom = Properties("Runtime_FromDate").ValueAsDateTime
            PreviewDateTo = Properties("Runtime_UpToDate").ValueAsDateTime
            PreviewCompanyIds = newCompaniesSelection
            PreviewTransferDebtors = Properties("Runtime_TransferDebtors").ValueAsBoolean
            PreviewTransferCreditors = Properties("Runtime_TransferCreditors").ValueAsBoolean

            Dim fromDate As String = Properties("Runtime_FromDate").GetValueSQL()
            Dim toDate As String = Properties("Runtime_UpToDate").GetValueSQL()
            ' One restriction carries both the date range and the company filter; Prefix is
            ' substituted per grid below.
            Dim dateCondition As String = String.Format("(PrefixDocument_Date BETWEEN {0} AND {1})" & vbCrLf &
                                                        "AND PrefixDocument_Company_ID IN ({2})",
                                                        fromDate, toDate, String.Join(",", PreviewCompanyIds))
            ' Debtor grids use the sales tables and the debtor flag. Creditor, invalid creditor
            ' and expense-report grids use the purchase tables and the creditor flag.
            UpdatePreviewTreeGrid("TGDebtors", Properties("Runtime_TransferDebtors").ValueAsBoolean, dateCondition.Replace("Prefix", "Sales"))
            UpdatePreviewTreeGrid("TGDebtorsInvalid", Properties("Runtime_TransferDebtors").ValueAsBoolean, dateCondition.Replace("Prefix", "Sales"))
            UpdatePreviewTreeGrid("TGCreditors", Properties("Runtime_TransferCreditors").ValueAsBoolean, dateCondition.Replace("Prefix", "Purchase"))
            UpdatePreviewTreeGrid("TGCreditorsInvalid", Properties("Runtime_TransferCreditors").ValueAsBoolean, dateCondition.Replace("Prefix", "Purchase"))
            UpdatePreviewTreeGrid("TGExpenseReports", Properties("Runtime_TransferCreditors").ValueAsBoolean, dateCondition.Replace("Prefix", "Purchase"))
        End If
    End Sub

    Private Sub UpdatePreviewTreeGrid(treeGridName As String, transferEnabled As Boolean, dateCondition As String)
        ' A grid name not found on the host is silently skipped.
        Dim treeGrid = DirectCast(Host.Control(treeGridName), BW2Browser.Controls.TreeGrid)
        If treeGrid IsNot Nothing Then
            ' Both restrictions are stored even when transfer is disabled. A later refresh, for
            ' example after InvalidateData, then still returns no rows through "0=1".
            treeGrid.SQLAdditionalRestrictions("Transfer") = If(transferEnabled, String.Empty, "0=1")
            treeGrid.SQLAdditionalRestrictions("Date") = dateCondition
            If transferEnabled Then
                treeGrid.RefreshData()
            Else
                ' A disabled grid is cleared locally instead of querying the database.
                treeGrid.InnerTable.DeleteAllRows()
                treeGrid.RefreshDataLocal()
            End If
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' Each layout pass re-checks the preview; the cached Preview fields keep repeated passes
        ' from refreshing unchanged grids.
        UpdatePreview()
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        Try
            ' Preselects the company remembered by the company selector cache, but only when the
            ' user has permission for it on the Financial screen.
            If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                Dim screen = "Financial"

                With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                    Dim userCompany As Integer = .CurrentUserCompany
                    If .DoesUserHaveCompanyPermission(userCompany, screen) Then
                        'Select correct company
                        Dim tg = DirectCast(Me.Host.Control("TGCompanies"), BW2Browser.Controls.TreeGrid)
                        ' The grid is refreshed before SetSelection so that the company's row is
                        ' loaded and can be selected.
                        tg.RefreshData()
                        tg.SetSelection(New Long() {userCompany})
                    End If
                End With
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed, so a selector problem never stops the layout from
            ' completing.
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub

#End Region

#Region "ServerEvents"

    ''' <summary>
    ''' Created, updated and deleted events are all handled identically by OnServerEvent.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As BW2Browser.Infos.BusinessObjectInfo)
        OnServerEvent(boi)
    End Sub
    Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BW2Browser.Infos.BusinessObjectInfo)
        OnServerEvent(boi)
    End Sub
    Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BW2Browser.Infos.BusinessObjectInfo)
        OnServerEvent(boi)
    End Sub

    Private Sub OnServerEvent(boi As BW2Browser.Infos.BusinessObjectInfo)
        ' Only opening-document events matter here; events for any other business object leave the
        ' grids untouched.
        If boi.ID = Nortavex.Business.Constants.Finance.Objects.OpeningDocument.Id Then
            Call DirectCast(Host.Control("TGDebtors"), BW2Browser.Controls.TreeGrid).InvalidateData()
            Call DirectCast(Host.Control("TGCreditors"), BW2Browser.Controls.TreeGrid).InvalidateData()
            Call DirectCast(Host.Control("TGDebtorsInvalid"), BW2Browser.Controls.TreeGrid).InvalidateData()
            Call DirectCast(Host.Control("TGCreditorsInvalid"), BW2Browser.Controls.TreeGrid).InvalidateData()
            Call DirectCast(Host.Control("TGExpenseReports"), BW2Browser.Controls.TreeGrid).InvalidateData()
        End If
    End Sub

#End Region

End Class

End Namespace
