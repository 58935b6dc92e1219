' Drives a two-grid screen for open creditor items: a master grid of accounts
' ("TreeGridSearchResult") and a detail grid of purchase documents ("TGClearingPayment") that is
' restricted to the account, company site and currency of the current master row. OnCreate
' registers the menu items, and OnLayout binds the grid fields; both must run before any control
' event or menu query reaches this item. Control events keep the detail grid filtered and store
' the chosen master row in user settings, and a later refresh of the master grid restores that
' row. Menu availability is rebuilt from both grid selections through IMenuProvider, and clicks
' are dispatched to payment, refund, clearing and report actions. Server events for one object
' group mark both grids as stale.
#Region "Imports"

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BusinessSuite.Purchase.Documents
Imports OblaTec.BusinessSuite.Reports
Imports Nortavex.Business.Constants

#End Region

Namespace Financials.Creditors

    Public Class OverviewOpenCreditors
        Inherits BusinessSuiteBase
        Implements IMenuProvider

#Region "Feeds"

        ''' <summary>
        ''' Assigned only in OnLayout. WithEvents lets the Handles clauses below attach their
        ''' handlers when these fields are set, so no event reaches them before layout.
        ''' </summary>
        Private WithEvents m_FilterToolbar As FilterToolbar
        Private WithEvents m_TGAccounts As TreeGrid
        Private WithEvents m_TGPurchaseDocuments As TreeGrid

#End Region

#Region "Event Handling"

        ''' <summary>
        ''' Every key registered here must also appear in GetSupportedMenuKeys and in the Select
        ''' Case of OnMenuItemClickInternal. The "RibbonProperties" entry is a semicolon-separated
        ''' string that places each item in a named ribbon group.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Menus.Add("PaymentProposal", "PaymentProposal", "PurchaseAdd", "").CustomData("RibbonProperties") = "group=processing;groupText=Processing"

            ' The three edit actions share one ribbon group, which the loop below assigns so the
            ' group string is written only once.
            Dim editMenus As MenuItem() = {
            Menus.Add("CreatePayment", "CreatePayment", "bank_out", ""),
            Menus.Add("CreateRefund", "CreateRefund", "bank_in", ""),
            Menus.Add("StartClearing", "ClearingPayment", "FinReceivablesMatch", "")
            }
            For Each editMenu As MenuItem In editMenus
                editMenu.CustomData("RibbonProperties") = "group=edit;groupText=Edit"
            Next

            Dim reportsmenus As MenuItem() = {
                Menus.Add("OpenCreditorsForm", "OPShowList", "reporttemplate", ""),
                Menus.Add("OPShowDetails", "R_AccountStatement", "partslist", ""),
                Menus.Add("AccountBalanceStatement", "AccountBalanceStatement", "partslist", "")
            }
            For Each item As MenuItem In reportsmenus
                item.CustomData("RibbonProperties") = "group=reportsmenu;groupText=Reports"
            Next

            ' Boolean runtime property with a default of True.
            ' m_FilterToolbar_SelectedFilterChanged keeps it in step with the filter toolbar.
            Properties.Add("Runtime_SearchActiveOnly", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            ' The filter toolbar is taken from the master grid, so filter changes refresh that
            ' grid through its ParentControl.
            m_TGAccounts = Host.Control("TreeGridSearchResult")
            m_FilterToolbar = m_TGAccounts.FilterToolbar

            m_TGPurchaseDocuments = Host.Control("TGClearingPayment")

            ' "0=1" matches no rows, so the detail grid stays empty until OnControlEvent replaces
            ' the "REST" restriction for a selected account.
            m_TGPurchaseDocuments.SQLAdditionalRestrictions("REST") = "0=1"

            Host.SetSplitterMinHeight(300)
        End Sub

        ''' <summary>
        ''' Only left-button clicks trigger an action. Other buttons reach the base class only.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            If Button = System.Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    Case "PaymentProposal"
                        Dim pf = Portal.CreateItem("725cc87c-6d82-4f58-aae1-cf69f334f786", False)    'PaymentProposal
                        pf.Show()

                    ' Both reports read the master grid's current row. If no row is current, the
                    ' ID arrays keep their zero values and the report or wizard still opens with
                    ' them.
                    Case "OPShowDetails", "AccountBalanceStatement"
                        Dim tgMain As TreeGrid = Host.Control("TreeGridSearchResult")
                        ' In Visual Basic, Dim x(0) declares a single-element array, so each
                        ' report receives exactly one account, site and currency.
                        Dim IDs(0) As Long
                        Dim LanguageNumber As Integer = 0
                        Dim CompanySiteIDs(0) As Long
                        Dim CurrencyIDs(0) As Long
                        Dim Company_ID As Long
                        Dim ProhibitShowingOfControl As Boolean = False

                        'CompanySelector cache enabled?
                        If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                            With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                                Dim userCompanyID = .CurrentUserCompany   'ID of the company the user is CURRENTLY logged in for
                                If .DoesUserHaveCompanyPermission(userCompanyID, "Creditors") Then
                                    Company_ID = userCompanyID
                                    ProhibitShowingOfControl = True
                                End If
                            End With
                        End If

                        Dim MainBuranRow As Integer = tgMain.InnerTable.CurrentRowIndex
                        If MainBuranRow > -1 Then
                            IDs(0) = tgMain.InnerTable.GetValue(MainBuranRow, "Account_ID")
                            ' The language number is the text that the cache returns for the
                            ' account's language dimension under the "[{Dimension_Name}]"
                            ' template. That text is converted to Integer on assignment, so it
                            ' must be numeric.
                            LanguageNumber = Portal.Cache.GetItemText(CInt(tgMain.InnerTable.GetValue(MainBuranRow, "Account_Language_Dimension_ID")), "[{Dimension_Name}]")
                            CompanySiteIDs(0) = CLng(tgMain.InnerTable.GetValue(MainBuranRow, "PurchaseDocument_CompanySite_ID"))
                            If ProhibitShowingOfControl = False Then
                                Company_ID = CLng(tgMain.InnerTable.GetValue(MainBuranRow, "CompanySite_Company_ID"))
                            End If
                            CurrencyIDs(0) = CLng(tgMain.InnerTable.GetValue(MainBuranRow, "PurchaseDocument_Currency_ID"))
                        End If

                        ' String.Compare returns 0 only for equal strings, so this picks the
                        ' statement report; "AccountBalanceStatement" takes the wizard branch.
                        If String.Compare(sender.Key, "OPShowDetails") = 0 Then
                            ' Using disposes the engine after ShowReport returns. The account ID
                            ' is passed both in the ID array and as a runtime property.
                            Using rp As New ReportEngine(Me, "bbd0e36b-2d09-470c-bbda-b8b1ad867736", IDs, CompanySiteIDs, CurrencyIDs)
                                rp.LanguageNumber = LanguageNumber
                                rp.RuntimeProperties.Add("Runtime_Company_ID", Company_ID)
                                rp.RuntimeProperties.Add("Runtime_Account_ID", IDs(0))
                                rp.ShowReport()
                            End Using
                        Else
                            ' UseDateFromTo is set before Init(), and the runtime properties are
                            ' written after Init(). The report runs only if the dialog returns OK,
                            ' and it is built from the wizard so it picks up the wizard's entries.
                            Dim wz As OblaTec.BusinessSuite.Financials.Reports.AccountBalanceStatementReportWizard = Portal.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountBalanceStatementWizard.Guid, False)
                            wz.UseDateFromTo = True
                            wz.Init()
                            wz.Properties("Runtime_ReportGUID").Value = "efd7cd2c-7c23-490e-b3ff-a21d6361dc48"
                            wz.Properties("Runtime_Company_ID").Value = Company_ID
                            wz.Properties("Runtime_Account_ID").Value = IDs(0)
                            If wz.ShowDialog = BW2DialogResult.OK Then
                                Using rp As New ReportEngine(wz, "efd7cd2c-7c23-490e-b3ff-a21d6361dc48", False, False)
                                    rp.ShowReport()
                                End Using
                            End If
                        End If

                    Case "OpenCreditorsForm"
                        ' The report GUID property is written before Show so the opened item
                        ' starts with that report.
                        Dim bi = CreateItem("513260e9-ad6c-4003-921f-a45b8d5f2152", False)
                        bi.Properties("Runtime_ReportGUID").Value = "94b34754-debf-414c-a4b9-0d12dc25c352"
                        bi.Show()

                    Case "CreatePayment"
                        ' The detail grid's selected item ID is the purchase document. A Nothing
                        ' result shows an information message instead of opening anything.
                        Dim tg2 As TreeGrid = Host.Control("TGClearingPayment")
                        Dim biPayment As BusinessItem = CreatePayment(tg2.SelectedItemID)
                        If biPayment Is Nothing Then
                            MsgBox("CouldNotCreatePayment", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Else
                            biPayment.Show()
                        End If

                    Case "CreateRefund"
                        Dim tg2 As TreeGrid = Host.Control("TGClearingPayment")
                        ' Passes this screen as the sender to the shared refund factory. A Nothing
                        ' result is reported the same way as a failed payment.
                        Dim newItem As BusinessItem = CreateRefund(tg2.SelectedItemID, Me)
                        If newItem Is Nothing Then
                            MsgBox("CouldNotCreateRefund", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Else
                            newItem.Show()
                        End If

                    Case "StartClearing"

                        Dim tgMain As TreeGrid = Me.m_TGPurchaseDocuments
                        ' Resolves the selected item ID to a row index. -1 (no selection) ends the
                        ' case silently.
                        Dim BuranRow As Integer = tgMain.GetRowIndex(tgMain.SelectedItemID)
                        If BuranRow > -1 Then
                            Dim accountID As Long = tgMain.InnerTable.GetValue(BuranRow, "PurchaseDocument_Account_ID")
                            Dim purchasedocument_CompanySite_ID As Long = tgMain.InnerTable.GetValue(BuranRow, "PurchaseDocument_CompanySite_ID")
                            Dim purchasedocument_Currency_ID As Long = tgMain.InnerTable.GetValue(BuranRow, "PurchaseDocument_Currency_ID")
                            ' All three IDs are needed to open a clearing. A zero in any of them
                            ' stops here with a message.
                            If accountID = 0 OrElse purchasedocument_CompanySite_ID = 0 OrElse purchasedocument_Currency_ID = 0 Then
                                Me.MsgBox("NoAccountOrCompanySite", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            Else
                                ' Two status gates, each ending the handler early: documents still
                                ' in editing status are rejected, and so are documents whose
                                ' invoice status is the in-payment-order value.
                                If CLng(tgMain.InnerTable.GetValue(BuranRow, "PurchaseDocument_Edit_Status_Dimension_ID")) = SalesPurchaseBase.DocumentEditStatus.ID.Editing Then
                                    Me.MsgBox("DocumentNotReleased", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                    Return
                                End If
                                If CLng(tgMain.InnerTable.GetValue(BuranRow, "PurchaseDocument_Invoice_Status_Dimension_ID")) = Nortavex.Business.Constants.Purchase.Dimensions.InvoiceStatusInPaymentOrder.Id Then
                                    Me.MsgBox("DocumentWithStatusDTAerfasst", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                    Return
                                End If

                                ' Opens the clearing item preset with the document's account,
                                ' currency and company site, plus the relation GUID read from the
                                ' detail grid.
                                Dim bi As BusinessItem = CreateItem("bf8ccc27-2536-4dc2-82ed-a7e46e6812ee", False) ' Clearing
                                bi.Properties("Runtime_Account_ID").Value = accountID
                                bi.Properties("Runtime_Currency_ID").Value = purchasedocument_Currency_ID
                                bi.Properties("Runtime_CompanySite_ID").Value = purchasedocument_CompanySite_ID
                                bi.Properties("Runtime_DebtorRelationGuid").Value = tgMain.InnerTable.GetValue("PurchaseDocument_DebtorRelationGuid")
                                bi.Show()
                            End If
                        End If

                End Select
            End If

        End Sub

        ''' <summary>
        ''' Shared, so other screens can create a refund from a purchase document without an
        ''' instance of this screen. It only delegates to Refund.
        ''' </summary>
        Public Shared Function CreateRefund(DocumentID As Long, sender As BusinessItem) As BusinessItem

            Return Refund.CreateRefundFromPurchaseDocument(DocumentID, sender)

        End Function

        ''' <summary>
        ''' Delegates to Payment, passing this item's Portal. It returns Nothing when no payment
        ''' could be created, and the caller checks for that.
        ''' </summary>
        Private Function CreatePayment(InvoiceID As Long) As BusinessItem

            Return Payment.CreatePaymentFromPurchaseDocument(Portal, InvoiceID)

        End Function

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)
            If sender.Name = "TreeGridSearchResult" Then
                ' A selection change and a completed refresh both re-filter the detail grid. With
                ' no current row (index -1), the "0=1" restriction empties it again.
                If e.Name = "SelectionChanged" OrElse e.Name = "AfterRefreshingData" Then
                    Dim tg As TreeGrid = sender
                    Dim tgRow As Integer = tg.InnerTable.CurrentRowIndex
                    Dim tg2 As TreeGrid = Host.Control("TGClearingPayment")
                    If tgRow < 0 Then
                        tg2.SQLAdditionalRestrictions("REST") = "0=1"
                        tg2.RefreshData()
                    Else
                        Dim accountID As Long = tg.InnerTable.GetValue(tgRow, "Account_ID")
                        Dim CurrencyID As Long = tg.InnerTable.GetValue(tgRow, "PurchaseDocument_Currency_ID")
                        Dim CompanySiteID As Long = tg.InnerTable.GetValue(tgRow, "PurchaseDocument_CompanySite_ID")
                        ' Built from Long values, so only digits reach the SQL text. For example,
                        ' account 42, site 3 and currency 1 give "PurchaseDocument_Account_ID=42
                        ' AND PurchaseDocument_CompanySite_ID=3 AND
                        ' PurchaseDocument_Currency_ID=1".
                        tg2.SQLAdditionalRestrictions("REST") = "PurchaseDocument_Account_ID=" & accountID & " AND PurchaseDocument_CompanySite_ID=" & CompanySiteID & " AND PurchaseDocument_Currency_ID=" & CurrencyID
                        tg2.RefreshData()
                        ' Saved after every re-filter so that SetCurrentRowByUserSetting can
                        ' restore the same row on the next refresh.
                        SaveUserSettings()
                    End If
                    e.Handled = True
                ElseIf e.Name = "RefreshingData" Then
                    Dim tg As TreeGrid = sender
                    Dim ev = CType(e, TreeGrid.RefreshingData)
                    Dim t = ev.Table
                    SetCurrentRowByUserSetting(t)
                    e.Handled = True
                ElseIf e.Name = "OnFilterMatching" Then
                    ' For an empty filter key, the match is marked handled and its result is set
                    ' to Nothing. Other keys are left unhandled here.
                    Dim ev = CType(e, TreeGrid.OnFilterMatching)
                    If ev.Key = "" Then
                        ev.Handled = True
                        ev.IsMatching = Nothing
                    End If
                End If

            ElseIf sender.Name = "TGClearingPayment" Then

                If e.Name <> "MenuItem.OpenItem" Then 'MenuItem.OpenItem is already being handled by BusinessItem.Menu_ItemClicked
                    ' A double-click runs the same path as the "StartClearing" menu item,
                    ' including all of its status checks.
                    If TypeOf e Is TreeGrid.DoubleClickRow Then
                        e.Handled = True
                        Menus("StartClearing").Click()
                    ElseIf TypeOf e Is TreeGrid.OnShowPopupMenu Then
                        Dim m_e = CType(e, TreeGrid.OnShowPopupMenu)
                        Dim tg As TreeGrid = sender

                        ' Adds at most one action, because of the ElseIf. Payment is offered for
                        ' documents in the first group; refund is offered for the second group or
                        ' for one specific object ID. These rules mirror GetMenus.
                        If Portal.IsBOIDInGroup(tg.SelectedItemBOID, "0c3e8197-97e8-4700-8c40-8b5be4c422b4") = True Then
                            m_e.MenuBar.AddSeparator()
                            m_e.MenuBar.Add(Menus("CreatePayment"))

                        ElseIf Portal.IsBOIDInGroup(tg.SelectedItemBOID, "fef7821e-fce7-42d8-a06f-9e54c2b8ab77") = True _
                            OrElse tg.SelectedItemBOID = Portal.GetItemIDbyGUID("2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5") Then
                            m_e.MenuBar.AddSeparator()
                            m_e.MenuBar.Add(Menus("CreateRefund"))
                        End If
                    End If
                End If

            End If

            ' The base class is called after every branch, including events already marked
            ' handled.
            MyBase.OnControlEvent(sender, e)

        End Sub

        ''' <summary>
        ''' Looks for the first row whose Selected flag is set, not CurrentRowIndex, and stores
        ''' "account;site;currency", for example "42;3;1". Nothing is written when no row is
        ''' selected, and any exception is swallowed.
        ''' </summary>
        Private Sub SaveUserSettings()
            Try

                Dim t = CType(Host.Control("TreeGridSearchResult"), TreeGrid).InnerTable
                If t.RowCount > 0 Then
                    Dim currrowindex As Integer = -1
                    For i As Integer = 0 To t.RowCount - 1
                        If t.Rows(i).Selected = True Then
                            currrowindex = i
                            Exit For
                        End If
                    Next

                    If currrowindex > -1 Then
                        Dim accountID As Long = t.GetValue(currrowindex, "Account_ID")
                        Dim SiteID As Long = t.GetValue(currrowindex, "PurchaseDocument_CompanySite_ID")
                        Dim currencyID As Long = t.GetValue(currrowindex, "PurchaseDocument_Currency_ID")
                        UserSettings.SetValue("Selected", accountID & ";" & SiteID & ";" & currencyID)
                    End If
                End If
            Catch

            End Try
        End Sub

        ''' <summary>
        ''' An empty setting or an unknown key selects row 0. A malformed setting (fewer than three
        ''' parts or non-numeric text) makes CLng or the index throw, the exception is swallowed,
        ''' and the selection is left as it was. An empty table is left untouched.
        ''' </summary>
        Private Sub SetCurrentRowByUserSetting(t As Table)
            Try
                If t.RowCount > 0 Then
                    Dim sr = UserSettings.GetString("Selected")
                    If sr = "" Then
                        t.Rows.Selected(0) = True
                        t.CurrentRowIndex = 0
                    Else
                        Dim tmp = sr.Split(";"c)
                        Dim accountID As Long = CLng(tmp(0))
                        Dim siteID As Long = CLng(tmp(1))
                        Dim currencyID As Long = CLng(tmp(2))

                        Dim key = {"Account_ID", "PurchaseDocument_CompanySite_ID", "PurchaseDocument_Currency_ID"}
                        ' Values are boxed as Object in the same order as the key columns, so the
                        ' multi-key index can match all three columns together.
                        Dim value = {CType(accountID, Object), CType(siteID, Object), CType(currencyID, Object)}

                        Dim i = t.GetMultiKeyIndex(key).GetRowIndex(value)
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
        ''' Created, updated and deleted items of the same object group all mark both grids as
        ''' stale.
        ''' </summary>
        Protected Overrides Sub OnServerEventItemCreated(ItemID As Long, boi As BusinessObjectInfo)
            If boi.IsInGroup("81d3c2f2-f139-4863-a687-8c30b414d351") Then
                CType(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
                CType(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
            End If
        End Sub
        Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
            If boi.IsInGroup("81d3c2f2-f139-4863-a687-8c30b414d351") Then
                CType(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
                CType(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
            End If
        End Sub

        Protected Overrides Sub OnServerEventItemDeleted(ItemID As Long, boi As BusinessObjectInfo)
            If boi.IsInGroup("81d3c2f2-f139-4863-a687-8c30b414d351") Then
                CType(Host.Control("TreeGridSearchResult"), TreeGrid).InvalidateData()
                CType(Host.Control("TGClearingPayment"), TreeGrid).InvalidateData()
            End If
        End Sub

#End Region

#Region "ControlEvents"

        ''' <summary>
        ''' The "active only" state is true exactly when the filter resolved from this GUID is
        ''' selected on the toolbar.
        ''' </summary>
        Private Sub m_FilterToolbar_SelectedFilterChanged(tb As FilterToolbar) Handles m_FilterToolbar.SelectedFilterChanged

            Dim searchActiveOnly As Boolean = Not tb.GetSelectedFilterByID(Portal.GetItemIDbyGUID("5b7f90e2-9487-4297-83b0-0a815014b887")) Is Nothing

            ' The grid is refreshed only when the value actually changes, so reselecting the same
            ' filter set does not reload it.
            If CBool(Properties("Runtime_SearchActiveOnly").Value) <> searchActiveOnly Then
                Properties("Runtime_SearchActiveOnly").ManagedValue = searchActiveOnly
                CType((CType(tb, OblaTec.BW2Browser.Forms.Control).ParentControl), TreeGrid).RefreshData()
            End If

        End Sub


#End Region

#Region "IMenuProvider Implementation"

        Public Overrides Function GetMenuProvider() As IMenuProvider
            Return Me
        End Function

        ''' <summary>
        ''' Any selected-ID change in either grid raises MenuChanged, so the host asks GetMenus for
        ''' the current menu set again.
        ''' </summary>
        Private Shadows Sub m_TreeGrid_SelectionChanged(sender As OblaTec.BW2Browser.Forms.Control, NewID As Long) Handles m_TGAccounts.SelectedItemIDChanged, m_TGPurchaseDocuments.SelectedItemIDChanged
            RaiseEvent MenuChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' A closed item throws instead of returning menus. "PaymentProposal" and
        ''' "OpenCreditorsForm" are always included. Clearing and payment or refund appear only when
        ''' a purchase document is selected, and the two reports appear only when the master grid
        ''' has a current row.
        ''' </summary>
        Public Function GetMenus() As System.Collections.Generic.IEnumerable(Of MenuItem) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetMenus
            If IsClosed() Then
                Throw New BW2CancelledException("Item was closed", Nothing)
            End If

            Dim Result As New List(Of MenuItem)

            'NewPaymentProposal is always in the menubar
            Result.Add(Menus("PaymentProposal"))

            'Clearings for selected purchaseDocument
            If CType(m_TGPurchaseDocuments, OblaTec.BW2Browser.Forms.Control).SelectedItemID <> 0 Then
                Result.Add(Menus("StartClearing"))

                Dim boid = m_TGPurchaseDocuments.SelectedItemBOID
                ' Checks the same group GUID that the popup menu checks with Portal.IsBOIDInGroup,
                ' but looks it up through the configuration's BusinessObjectInfos.
                If Portal.ConfigurationInfo.BusinessObjectInfos.Item(boid).IsInGroup("0c3e8197-97e8-4700-8c40-8b5be4c422b4") = True Then
                    Result.Add(Menus("CreatePayment"))

                ElseIf Portal.IsBOIDInGroup(m_TGPurchaseDocuments.SelectedItemBOID, "fef7821e-fce7-42d8-a06f-9e54c2b8ab77") = True _
                    OrElse m_TGPurchaseDocuments.SelectedItemBOID = Portal.GetItemIDbyGUID("2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5") Then
                    Result.Add(Menus("CreateRefund"))
                End If


            End If

            'OpenCreditors
            Result.Add(Menus("OpenCreditorsForm"))

            If m_TGAccounts.InnerTable.CurrentRowIndex > -1 Then
                Result.Add(Menus("OPShowDetails"))
                Result.Add(Menus("AccountBalanceStatement"))
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Raised from m_TreeGrid_SelectionChanged whenever either grid's selected ID changes.
        ''' </summary>
        Public Event MenuChanged(sender As Object, e As EventArgs) Implements OblaTec.BW2Browser.Controls.IMenuProvider.MenuChanged

        ''' <summary>
        ''' Must list the same keys that OnCreate registers and OnMenuItemClickInternal handles.
        ''' </summary>
        Public Function GetSupportedMenuKeys() As System.Collections.Generic.IEnumerable(Of String) Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetSupportedMenuKeys
            Return {"PaymentProposal", "CreatePayment", "CreateRefund", "StartClearing", "OpenCreditorsForm", "OPShowDetails", "AccountBalanceStatement"}
        End Function

        ''' <summary>
        ''' Returns the GUID of this item's own business object as the owner of the listed menus.
        ''' </summary>
        Public Function GetOwnerBusinessObjectGuid() As String Implements OblaTec.BW2Browser.Controls.IMenuProvider.GetOwnerBusinessObjectGuid
            Return BusinessObject.GUID
        End Function

#End Region

    End Class

End Namespace
