' Runs a two-pane debtor clearing screen. The left pane is an account grid, TreeGridSearchResult,
' and the right pane is a sales document grid, TGClearingPayment. Selecting or reloading an
' account row rewrites the document grid's "REST" restriction to that row's account, site and
' currency, then refreshes it. The chosen key is saved in user settings so the same row is picked
' again on the next load. Menu items created in OnCreate are offered by GetMenus according to the
' current selection and the document's business object group. OnMenuItemClickInternal dispatches
' them to reports, payment or refund creation, or a clearing starter item, and server item events
' invalidate both grids.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.GeneratedCode.BWPrime
Imports OblaTec.BusinessSuite.Reports
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports RelationGuids = Nortavex.Business.Constants.Platform.Relations

Namespace Financials.Debtors

    Public Class ClearingPaymentOverview
        Inherits BusinessSuiteBase
        Implements IMenuProvider

        ''' <summary>
        ''' Set from the account grid in OnLayout. Because it is declared WithEvents,
        ''' m_FilterToolbar_SelectedFilterChanged only fires after that assignment.
        ''' </summary>
        Private WithEvents m_FilterToolbar As FilterToolbar
        ''' <summary>
        ''' Account grid, bound in OnLayout. Its SelectionChanged feeds m_TreeGrid_SelectionChanged,
        ''' and GetMenus reads its current row.
        ''' </summary>
        Private WithEvents m_TGAccounts As TreeGrid
        ''' <summary>
        ''' Document grid, bound in OnLayout. StartClearing and GetMenus read its selected item.
        ''' </summary>
        Private WithEvents m_TGSalesDocuments As TreeGrid

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' A menu key is the string matched in OnMenuItemClickInternal, GetMenus and
            ' GetSupportedMenuKeys, so a renamed key must change in all three places.
            Dim Processing As MenuItem() = {
                    Menus.Add("PaymentProposal", "PaymentProposal", "PurchaseAdd")
            }
            For Each mi As MenuItem In Processing
                mi.CustomData("RibbonProperties") = "group=processing;groupText=Processing"
            Next
            Dim Edit As MenuItem() = {
                    Menus.Add("CreatePayment", "CreatePayment", "FinReceivablesPaymentin"),
                    Menus.Add("CreateRefund", "CreateRefund", "bank_out"),
                    Menus.Add("StartClearing", "ClearingPayment", "FinReceivablesMatch")
            }
            For Each mi As MenuItem In Edit
                mi.CustomData("RibbonProperties") = "group=edit;groupText=Edit"
            Next
            Dim Reports As MenuItem() = {
                    Menus.Add("OpenDebtorsForm", "OPShowList", "reporttemplate"),
                    Menus.Add("OPShowDetails", "R_AccountStatement", "partslist", ""),
                    Menus.Add("AccountBalanceStatement", "AccountBalanceStatement", "partslist", "")
            }
            For Each mi As MenuItem In Reports
                mi.CustomData("RibbonProperties") = "group=reportsmenu;groupText=Reports"
            Next

            ' Starts as True and is kept in step with the filter toolbar by
            ' m_FilterToolbar_SelectedFilterChanged.
            Properties.Add("Runtime_SearchActiveOnly", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True)
        End Sub


        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            m_TGAccounts = Host.Control("TreeGridSearchResult")

            ' Binding the field here attaches the WithEvents handler for SelectedFilterChanged.
            m_FilterToolbar = m_TGAccounts.FilterToolbar

            m_TGSalesDocuments = DirectCast(Host.Control("TGClearingPayment"), TreeGrid)

            ' "0=1" matches no rows, so the document grid stays empty until OnControlEvent sets a
            ' real restriction for a selected account.
            m_TGSalesDocuments.SQLAdditionalRestrictions("REST") = "0=1"
            ' Restores the splitter saved in OnClose, or 300 when no setting exists yet.
            Me.Host.SplitterPosVertical = UserSettings.GetIntegerOrDefault("SplitterVal", 300)
        End Sub

        Protected Overrides Sub OnClose(ByRef cancel As Boolean)
            ' Errors from the settings store are swallowed so that closing is never blocked;
            ' MyBase.OnClose still runs.
            Try
                UserSettings.SetValue("SplitterVal", Me.Host.SplitterPosVertical)
            Catch ex As Exception
            End Try

            MyBase.OnClose(cancel)
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            ' The base handler runs for every button, but actions fire only on a left click.
            If Button = MouseButtons.Left Then

                Select Case sender.Key
                    Case "PaymentProposal"
                        Portal.CreateItem("898f7d18-333a-48a1-b0b8-aa40cb5e4b21").Show()
                    Case "OpenDebtorsForm"
                        Dim biReport As BusinessItem = CreateItem("513260e9-ad6c-4003-921f-a45b8d5f2152")
                        biReport.Properties("Runtime_ReportGUID").Value = "6b11fef0-5a14-4de6-9f12-e629c8c1b4e5"
                        biReport.Show()
                    Case "OPShowDetails", "AccountBalanceStatement"
                        ' Account statement 
                        Dim treegrid As TreeGrid = Host.Control("TreeGridSearchResult")
                        ' The report engine takes arrays, so each ID is a one-element array. All
                        ' IDs stay 0 when no account row is current.
                        Dim idxAccounts(0) As Long
                        Dim CompanyID As Long = 0
                        Dim CompanySiteIDs(0) As Long
                        Dim CurrencyIDs(0) As Long
                        Dim LanguageDimensionID As Integer = 0
                        Dim IsMandatorManagedCompany As Boolean = False
                        ' old functionality was on a current site. Later it changed to company. Get current company from current site info
                        If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                            With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                                Dim currentCompanyID As Integer = .CurrentUserCompany
                                If .DoesUserHaveCompanyPermission(currentCompanyID, "Debtors") Then
                                    CompanyID = currentCompanyID
                                    IsMandatorManagedCompany = True
                                End If
                            End With
                        End If

                        Dim selectedRowIndex As Integer = treegrid.InnerTable.CurrentRowIndex
                        If selectedRowIndex > -1 Then
                            idxAccounts(0) = CLng(treegrid.InnerTable.GetValue(selectedRowIndex, "Account_ID"))
                            ' The row's language dimension ID is turned into that dimension's name
                            ' through the cache, and the name is parsed as the report language
                            ' number. CInt fails if the name is not numeric.
                            LanguageDimensionID = CInt(Portal.Cache.GetItemText(CInt(treegrid.InnerTable.GetValue(selectedRowIndex, "Account_Language_Dimension_ID")),
                                                                                            "[{Dimension_Name}]"))
                            CompanySiteIDs(0) = CLng(treegrid.InnerTable.GetValue(selectedRowIndex, "SalesDocument_CompanySite_ID"))
                            If Not IsMandatorManagedCompany Then CompanyID = CLng(treegrid.InnerTable.GetValue(selectedRowIndex, "CompanySite_Company_ID"))
                            CurrencyIDs(0) = CLng(treegrid.InnerTable.GetValue(selectedRowIndex, "SalesDocument_Currency_ID"))
                        End If

                        ' OPShowDetails runs the account statement report at once, while
                        ' AccountBalanceStatement first shows a wizard.
                        If String.Compare(sender.Key, "OPShowDetails") = 0 Then

                            Using engine As New ReportEngine(Me, Nortavex.Business.Constants.Finance.Reports.DebtorAccountStatement.Guid, idxAccounts, CompanySiteIDs, CurrencyIDs)
                                engine.LanguageNumber = LanguageDimensionID
                                engine.RuntimeProperties.Add("Runtime_Company_ID", CompanyID)
                                engine.RuntimeProperties.Add("Runtime_Account_ID", idxAccounts(0))
                                engine.ShowReport()
                            End Using

                        Else

                            Dim biReportWizard As Financials.Reports.AccountBalanceStatementReportWizard = CType(Portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountBalanceStatementWizard.Guid), Financials.Reports.AccountBalanceStatementReportWizard)
                            ' UseDateFromTo is set before Init, and the report, company and
                            ' account properties are assigned after it.
                            biReportWizard.UseDateFromTo = True
                            biReportWizard.Init()
                            biReportWizard.Properties("Runtime_ReportGUID").Value = Nortavex.Business.Constants.Finance.Reports.AccountBalance.Guid
                            biReportWizard.Properties("Runtime_Company_ID").Value = CompanyID
                            biReportWizard.Properties("Runtime_Account_ID").Value = idxAccounts(0)

                            ' Show the Wizard and abort if cancelled
                            If biReportWizard.ShowDialog() = BusinessItem.BW2DialogResult.OK Then
                                ' The engine is built from the wizard item so that it picks up the
                                ' values entered in the dialog.
                                Using engine As New ReportEngine(biReportWizard, Nortavex.Business.Constants.Finance.Reports.AccountBalance.Guid, False, False)
                                    engine.ShowReport()
                                End Using
                            End If
                        End If

                    Case "CreatePayment"
                        ' Uses the item selected in the document grid. GetMenus and the popup menu
                        ' offer this action only for documents in one business object group.
                        Dim biNewPayment As BusinessItem = CreatePayment(CType(Host.Control("TGClearingPayment"), TreeGrid).SelectedItemID, Me)
                        If biNewPayment Is Nothing Then
                            MsgBox("CouldNotCreatePayment", "Prime")
                        Else
                            biNewPayment.Show()
                        End If
                    Case "CreateRefund"
                        Dim biNewRefund As BusinessItem = CreateRefund(CType(Host.Control("TGClearingPayment"), TreeGrid).SelectedItemID, Me)
                        If biNewRefund Is Nothing Then
                            MsgBox("CouldNotCreateRefund", "Prime")
                        Else
                            biNewRefund.Show()
                        End If
                    Case "StartClearing"
                        ' Has a correct document been selected?
                        Dim RowIndex As Integer = m_TGSalesDocuments.GetRowIndex(m_TGSalesDocuments.SelectedItemID)
                        If RowIndex > -1 Then
                            Dim AccountID As Long = CLng(m_TGSalesDocuments.InnerTable.GetValue(RowIndex, "SalesDocument_Account_ID"))
                            Dim CompanySiteID As Long = CLng(m_TGSalesDocuments.InnerTable.GetValue(RowIndex, "SalesDocument_CompanySite_ID"))
                            Dim CurrencyID As Long = CLng(m_TGSalesDocuments.InnerTable.GetValue(RowIndex, "SalesDocument_Currency_ID"))

                            ' A document without an account, site or currency cannot be cleared,
                            ' so a zero in any of the three stops here.
                            If AccountID = 0 OrElse CompanySiteID = 0 OrElse CurrencyID = 0 Then
                                MsgBox("NoAccountOrCompanySite", "Prime")
                                Exit Sub
                            End If

                            ' Documents still in Editing status are rejected, so only released
                            ' documents reach clearing.
                            If CLng(m_TGSalesDocuments.InnerTable.GetValue(RowIndex, "SalesDocument_Edit_Status_Dimension_ID")) = DocumentEditStatus.ID.Editing Then
                                MsgBox("DocumentNotReleased", "Prime")
                                Exit Sub
                            End If

                            ' The remittance status is compared with the item ID resolved from a
                            ' fixed GUID, and matching documents are blocked with a warning.
                            If CLng(m_TGSalesDocuments.InnerTable.GetValue(RowIndex, "SalesDocument_Remittance_Status_Dimension_ID")) = Portal.GetItemIDbyGUID("e995c884-fdd6-44b7-a309-5620e2ef81c3") Then
                                MsgBox("DocumentWithStatusDTAerfasst", "Prime", , MessageBoxStyle.Exclamation)
                                Exit Sub
                            End If

                            ' create new starter item
                            Dim biNewItem As BusinessItem = CreateItem("f7699c57-8f84-4e3b-9f9f-422bebd0d4ef")
                            ' The starter item takes the document's account, currency, site and
                            ' debtor relation GUID as runtime properties before it is shown.
                            biNewItem.Properties("Runtime_Account_ID").Value = AccountID
                            biNewItem.Properties("Runtime_Currency_ID").Value = CurrencyID
                            biNewItem.Properties("Runtime_CompanySite_ID").Value = CompanySiteID
                            biNewItem.Properties("Runtime_DebtorRelationGuid").Value = m_TGSalesDocuments.InnerTable.GetValue(RowIndex, "SalesDocument_DebtorRelationGuid")
                            biNewItem.Show()
                        End If
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Gets all available Sales Documents
        ''' </summary>
        Private Function GetSalesDocument(CompanySiteID As Long, AccountID As Long, CurrencyID As Long) As Table
            ' IDs are Long values and go into the SQL text unquoted. ReplaceSQL expands the
            ' [{...}] templates, and only Released documents are returned, in date order.
            Return Portal.GetTable(ReplaceSQL("SELECT SalesDocument_ID, SalesDocument_BOID, SalesDocument_Date, SalesDocument_FinancialAccount_ID FROM terpSalesDocuments " &
                        "WHERE SalesDocument_CompanySite_ID = " & CompanySiteID.ToString() & " AND SalesDocument_Account_ID = " & AccountID.ToString() & " AND SalesDocument_Currency_ID = " & CurrencyID.ToString() &
                                   " AND [{SQLTemplate.SalesDocuments.WhereOpenDebtorsGroup}]" &
                        " AND [{SQLTemplate.SalesDocuments.WhereStatusDebtorActive}]" &
                        " AND SalesDocument_Edit_Status_Dimension_ID = " & DocumentEditStatus.ID.Released &
                        " ORDER BY SalesDocument_Date"))
        End Function

        ''' <summary>
        ''' Events are routed by control name. The base handler runs at the end for every event,
        ''' whether or not it was handled here.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            If sender.Name = "TreeGridSearchResult" Then
                If e.Name = "SelectionChanged" OrElse e.Name = "AfterRefreshingData" Then
                    ' load sales documents
                    Dim tgRoot As TreeGrid = DirectCast(sender, TreeGrid)
                    ' A negative current row means no account is selected, and the document grid
                    ' is emptied with the "0=1" restriction.
                    Dim nRowIndex As Integer = tgRoot.InnerTable.CurrentRowIndex
                    Dim tgSalesDocument As TreeGrid = DirectCast(Host.Control("TGClearingPayment"), TreeGrid)
                    If nRowIndex < 0 Then
                        tgSalesDocument.SQLAdditionalRestrictions("REST") = "0=1"
                        tgSalesDocument.RefreshData()
                    Else
                        Dim AccountID As Long = CLng(tgRoot.InnerTable.GetValue(nRowIndex, "Account_ID"))
                        Dim CurrencyID As Long = CLng(tgRoot.InnerTable.GetValue(nRowIndex, "SalesDocument_Currency_ID"))
                        Dim CompanySiteID As Long = CLng(tgRoot.InnerTable.GetValue(nRowIndex, "SalesDocument_CompanySite_ID"))

                        ' set restrictions
                        Dim AccountRestriction As String
                        ' A 0 ID becomes IS NULL. For example, Account_ID 0, site 5 and currency 3
                        ' give "SalesDocument_Account_ID IS NULL AND
                        ' SalesDocument_CompanySite_ID=5 AND SalesDocument_Currency_ID=3".
                        ' Currency has no null branch.
                        If AccountID = 0 Then
                            AccountRestriction = "SalesDocument_Account_ID IS NULL"
                        Else
                            AccountRestriction = "SalesDocument_Account_ID=" & AccountID
                        End If

                        Dim CompanySiteRestriction As String
                        If CompanySiteID = 0 Then
                            CompanySiteRestriction = "SalesDocument_CompanySite_ID IS NULL"
                        Else
                            CompanySiteRestriction = "SalesDocument_CompanySite_ID=" & CompanySiteID
                        End If

                        tgSalesDocument.SQLAdditionalRestrictions("REST") = AccountRestriction & " AND " & CompanySiteRestriction & " AND SalesDocument_Currency_ID=" & CurrencyID

                        tgSalesDocument.RefreshData()
                        ' The selection is saved only after a real account row has loaded its
                        ' documents.
                        SaveUserSettings()
                    End If
                    e.Handled = True
                ElseIf e.Name = "RefreshingData" Then
                    Dim tgRoot As TreeGrid = DirectCast(sender, TreeGrid)
                    ' Before the account grid shows freshly loaded data, the row remembered in
                    ' user settings is preselected.
                    Dim t As Table = DirectCast(e, TreeGrid.RefreshingData).Table

                    SetCurrentRowByUserSetting(t)
                    e.Handled = True
                ElseIf TypeOf e Is TreeGrid.OnFilterMatching Then
                    Dim dcfm As TreeGrid.OnFilterMatching = CType(e, TreeGrid.OnFilterMatching)
                    ' A filter match request with an empty Key is answered as not matching and
                    ' marked handled. Other keys are left to the default matching.
                    If dcfm.Key = "" Then
                        dcfm.Handled = True
                        dcfm.IsMatching = False
                    End If
                End If

            ElseIf sender.Name = "TGClearingPayment" Then
                ' All document grid events except MenuItem.OpenItem are handled here. Double-click
                ' goes through the StartClearing menu item, so it runs the same checks as the
                ' ribbon.
                If e.Name <> "MenuItem.OpenItem" Then
                    If TypeOf e Is TreeGrid.DoubleClickRow Then
                        e.Handled = True
                        Menus("StartClearing").Click()
                    ElseIf TypeOf e Is TreeGrid.OnShowPopupMenu Then
                        Dim eShowPopUpMenu As TreeGrid.OnShowPopupMenu = CType(e, TreeGrid.OnShowPopupMenu)
                        Dim BO_ID As Long = CType(sender, TreeGrid).SelectedItemBOID

                        ' This group test mirrors GetMenus, so the context menu and the ribbon
                        ' offer the same payment or refund action.
                        If Portal.ConfigurationInfo.BusinessObjectInfos(BO_ID).IsInGroup("66290d02-35d2-44c4-b41b-4be250008eb1") Then
                            eShowPopUpMenu.MenuBar.AddSeparator()
                            eShowPopUpMenu.MenuBar.Add(Menus("CreatePayment"))
                        ElseIf Portal.ConfigurationInfo.BusinessObjectInfos(BO_ID).IsInGroup("ffa3593f-786b-4ce1-b6c9-b35df0af9653") OrElse Portal.ConfigurationInfo.BusinessObjectInfos(BO_ID).IsInGroup("a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104") Then
                            eShowPopUpMenu.MenuBar.AddSeparator()
                            eShowPopUpMenu.MenuBar.Add(Menus("CreateRefund"))
                        End If
                    End If
                End If
            End If

            MyBase.OnControlEvent(sender, e)
        End Sub

        ''' <summary>
        ''' A shared wrapper, so callers can create a refund from a sales document without an
        ''' instance of this form.
        ''' </summary>
        Public Shared Function CreateRefund(DocumentID As Long, sender As BusinessItem) As BusinessItem
            Return Refund.CreateRefundFromSalesDocument(DocumentID, sender)
        End Function

        ''' <summary>
        ''' A shared wrapper around Payment.CreatePaymentFromSalesDocument. OnMenuItemClickInternal
        ''' shows a message when it returns Nothing.
        ''' </summary>
        Public Shared Function CreatePayment(InvoiceID As Long, sender As BusinessItem) As BusinessItem
            Return Payment.CreatePaymentFromSalesDocument(InvoiceID, sender)
        End Function

        ''' <summary>
        ''' Saves the first row marked Selected, not CurrentRowIndex, as "account;site;currency",
        ''' for example "1042;7;3". The third value is the currency ID even though it is held in
        ''' DocumentID. Any error is swallowed.
        ''' </summary>
        Private Sub SaveUserSettings()
            Try
                Dim t As Table = DirectCast(Me.Host.Control("TreeGridSearchResult"), TreeGrid).InnerTable

                If t.RowCount > 0 Then
                    Dim nRowIndex As Integer = -1
                    For i As Integer = 0 To t.RowCount - 1
                        If t.Rows(i).Selected Then
                            nRowIndex = i
                            Exit For
                        End If
                    Next

                    If nRowIndex > -1 Then
                        Dim AccountID As Long = CLng(t.GetValue(nRowIndex, "Account_ID"))
                        Dim CompanySiteID As Long = CLng(t.GetValue(nRowIndex, "SalesDocument_CompanySite_ID"))
                        Dim DocumentID As Long = CLng(t.GetValue(nRowIndex, "SalesDocument_Currency_ID"))
                        UserSettings.SetValue("Selected", AccountID.ToString & ";" & CompanySiteID.ToString & ";" & DocumentID.ToString)
                    End If
                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Reads the "account;site;currency" setting back and looks the row up through a
        ''' three-column key index in the same order it was saved. An empty setting or an unknown
        ''' key selects row 0.
        ''' </summary>
        Private Sub SetCurrentRowByUserSetting(t As Table)
            Try
                If t.RowCount > 0 Then
                    Dim sSelected As String = UserSettings.GetString("Selected")
                    If "" = sSelected Then
                        t.Rows.Selected(0) = True
                        t.CurrentRowIndex = 0
                    Else
                        Dim parts() As String = sSelected.Split(";"c)

                        ' The parts are converted to Long to match the column values. If the
                        ' string has fewer than three parts, or a part is not numeric, an
                        ' exception is raised, swallowed below, and no row is preselected.
                        Dim nRowIndex As Integer = t.GetMultiKeyIndex(New String() {"Account_ID", "SalesDocument_CompanySite_ID", "SalesDocument_Currency_ID"}).GetRowIndex(New Object() {CLng(parts(0)), CLng(parts(1)), CLng(parts(2))})

                        If nRowIndex > -1 Then
                            t.Rows.Selected(nRowIndex) = True
                            t.CurrentRowIndex = nRowIndex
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
        ''' When an item of the fixed business object GUID, or of the fixed group, is created, both
        ''' grids are invalidated so they reload their data.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As BusinessObjectInfo)

            If boi.GUID = "3563dc43-f900-431b-b713-ecb7d7ddb7db" OrElse boi.IsInGroup("c4ced81c-adc6-4b25-a9c4-c8f43bdfc0d8") Then
                CType(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
                CType(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
            End If
        End Sub

        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)

            ' The same test as for created items keeps both grids current after updates.
            If boi.GUID = "3563dc43-f900-431b-b713-ecb7d7ddb7db" OrElse boi.IsInGroup("c4ced81c-adc6-4b25-a9c4-c8f43bdfc0d8") Then
                CType(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
                CType(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
            End If
        End Sub

        Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)

            ' The same test again, so deleted items drop out of both grids.
            If boi.GUID = "3563dc43-f900-431b-b713-ecb7d7ddb7db" OrElse boi.IsInGroup("c4ced81c-adc6-4b25-a9c4-c8f43bdfc0d8") Then
                CType(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
                CType(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
            End If
        End Sub

        Private Sub m_FilterToolbar_SelectedFilterChanged(tb As FilterToolbar) Handles m_FilterToolbar.SelectedFilterChanged
            ' The active-only flag is true when the filter whose ID comes from the fixed GUID is
            ' among the selected filters.
            Dim activeOnly As Boolean = (tb.GetSelectedFilterByID(Portal.GetItemIDbyGUID("5b7f90e2-9487-4297-83b0-0a815014b887")) IsNot Nothing)
            ' The property is written and the grid refreshed only when the flag actually changes,
            ' which avoids redundant reloads.
            If CBool(Properties("Runtime_SearchActiveOnly").Value) <> activeOnly Then
                Properties("Runtime_SearchActiveOnly").ManagedValue = activeOnly
                DirectCast(tb.ParentControl, TreeGrid).RefreshData()
            End If
        End Sub

        Public Overrides Function GetMenuProvider() As IMenuProvider
            Return Me
        End Function

#Region "IMenuProvider"

        ''' <summary>
        ''' A selection change in either grid raises MenuChanged so the host queries GetMenus again.
        ''' </summary>
        Private Sub m_TreeGrid_SelectionChanged(sender As Control) Handles m_TGAccounts.SelectionChanged, m_TGSalesDocuments.SelectionChanged
            RaiseEvent MenuChanged(Me, EventArgs.Empty)
        End Sub

        Public Function GetMenus() As IEnumerable(Of MenuItem) Implements IMenuProvider.GetMenus
            ' Fails fast once the item is closed, instead of returning menus that belong to a
            ' closed form.
            If Me.IsClosed Then
                ' don't access a closed item that won't succeed and will damage the utility if somebody
                ' calls BusinessFormActions with the current formitem
                Throw New BusinessObjects.BW2CancelledException("Item was closed", Nothing)
            End If

            ' The menus are added in a fixed order. PaymentProposal and OpenDebtorsForm always
            ' appear. StartClearing, with payment or refund, appears only when a document is
            ' selected. The statement items appear only when an account row is current.
            Dim result As New List(Of MenuItem)

            result.Add(Menus("PaymentProposal"))

            ' A SelectedItemID of 0 means no document is selected in the grid.
            If m_TGSalesDocuments.SelectedItemID <> 0 Then
                result.Add(Menus("StartClearing"))

                Dim BO_ID As Long = m_TGSalesDocuments.SelectedItemBOID

                If Portal.ConfigurationInfo.BusinessObjectInfos(BO_ID).IsInGroup("66290d02-35d2-44c4-b41b-4be250008eb1") Then
                    result.Add(Menus("CreatePayment"))
                ElseIf Portal.ConfigurationInfo.BusinessObjectInfos(BO_ID).IsInGroup("ffa3593f-786b-4ce1-b6c9-b35df0af9653") OrElse Portal.ConfigurationInfo.BusinessObjectInfos(BO_ID).IsInGroup("a5fe8d04-a93c-4a2b-af6f-09c2bb2d8104") Then
                    result.Add(Menus("CreateRefund"))
                End If
            End If

            result.Add(Menus("OpenDebtorsForm"))
            If m_TGAccounts.InnerTable.CurrentRowIndex > -1 Then
                result.Add(Menus("OPShowDetails"))
                result.Add(Menus("AccountBalanceStatement"))
            End If

            Return result
        End Function

        Public Event MenuChanged As IMenuProvider.MenuChangedEventHandler Implements IMenuProvider.MenuChanged

        ''' <summary>
        ''' Must list the same keys that OnCreate registers and that GetMenus can return.
        ''' </summary>
        Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
            Return {"PaymentProposal",
                    "CreatePayment",
                    "CreateRefund",
                    "StartClearing",
                    "OpenDebtorsForm",
                    "OPShowDetails",
                    "AccountBalanceStatement"}
        End Function

        ''' <summary>
        ''' Returns the GUID of this form's own business object.
        ''' </summary>
        Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
            Return BusinessObject.GUID
        End Function
#End Region
    End Class
End Namespace
