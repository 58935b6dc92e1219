' Implements a collective financial document whose header carries a runtime currency and input
' rate that are read from its stored entry rows and written back to them. On create it derives the
' currency and rate from the stored items, locks header fields once transfers exist, and adds a
' Difference indicator. RefreshDifference keeps that indicator and m_diff in step with the stored
' signed total, and CanSave allows saving only when that total is zero. Changes to company,
' currency or date recompute the rate through the currency calculator. On a saved document,
' validating a new rate or date starts a timer that saves it, and OnSaveInternal then pushes the
' new rate into every accounting entry. A shared factory builds a saved document with one unsaved
' accounting entry.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business

Namespace Financials.Documents
''' <summary>
''' A financial document, which contains the accounts entries but not VAT between accounts.
''' </summary>
Public Class CollectiveDocument
    Inherits FinancialDocumentBase

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' Runtime_Currency_ID is a required runtime property that can be picked through the given
        ' browse. Its value comes from the document's items rather than from a header column.
        Dim propCurrency = Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
        With propCurrency
            .BrowseGUID = "f868ae80-3f70-408a-84ed-080733bd1af5"
            .RequiresValue = True

            Dim l_CurrencyId As Long
            Dim l_CurrencyRate As Decimal = 0

            Dim l_HasTranfers As Boolean = False

            If ID <> 0 Then
                ' One aggregate row summarises all items: the number of items linked to a
                ' financial transfer, and the lowest rate and lowest currency ID. If the items
                ' carry different currencies, the smallest ID is the one shown.
                Dim tbl = GetTable("SELECT SUM(CASE WHEN FinancialDocumentItem_FinancialTransfer_ID IS NOT NULL THEN 1 ELSE 0 END) AS FinancialTransferCount, MIN(FinancialDocumentItem_Input_CurrencyRate) AS FinancialDocumentItem_Input_CurrencyRate, MIN(FinancialDocumentItem_Currency_ID) AS FinancialDocumentItem_Currency_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID = " & ID)
                If tbl.RowCount > 0 Then
                    l_CurrencyId = CType(tbl.GetValue(0, "FinancialDocumentItem_Currency_ID"), Long)
                    l_CurrencyRate = CType(tbl.GetValue(0, "FinancialDocumentItem_Input_CurrencyRate"), Decimal)
                    l_HasTranfers = CType(tbl.GetValue(0, "FinancialTransferCount"), Integer) > 0
                End If
            End If

            With Properties("Runtime_Currency_ID")
                Try
                    ' A zero currency, as on a new document, falls back to the company currency.
                    ' Any failure while assigning the value also falls back to the company
                    ' currency.
                    If l_CurrencyId = 0 Then
                        .ManagedValue = GetCompanyCurrency()
                    Else
                        .ManagedValue = l_CurrencyId
                    End If
                Catch ex As Exception
                    .ManagedValue = GetCompanyCurrency()
                End Try
            End With

            Dim propCurrencyRate = Properties.Add("Runtime_Input_CurrencyRate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True, PropertyInfo.ContentType.ctNormal, 0)
            With propCurrencyRate
                .RequiresValue = True
                .MustNotSave = False
                ' A new document starts at rate 1 unless sub-requests are suppressed. A stored
                ' rate of zero is shown as 1, and that value is recorded as the original so the
                ' loaded value starts as the baseline.
                If ID = 0 Then
                    If Not SuppressSubRequests Then
                        .Value = 1.0
                    End If
                Else
                    If l_CurrencyRate = 0 Then
                        l_CurrencyRate = 1
                    End If
                    .Value = l_CurrencyRate
                    .OriginalValue = .Value
                End If
            End With

            ' Once any item is linked to a transfer, company, site, date and rate are locked,
            ' because changing them would change entries that transfers already refer to.
            If l_HasTranfers Then
                Properties("FinancialDocument_Company_ID").ReadOnly = True
                Properties("FinancialDocument_CompanySite_ID").ReadOnly = True
                Properties("FinancialDocument_Date").ReadOnly = True
                Properties("Runtime_Input_CurrencyRate").ReadOnly = True
            End If

            ' The Difference item is only created here. OnLayoutComplete places it in the grid
            ' toolbar, and RefreshDifference sets its caption and colour.
            With Menus.AddInfoMenuItem("Difference", "", "", "")
                .ForeColor = Color.Blue
            End With

            ' Adds a condition from a named SQL template to the company validation rule, which
            ' narrows the companies the user may pick.
            Properties("FinancialDocument_Company_ID").UserValidationRuleSQL &= " AND [{SQLTemplate.CollectiveDocuments.WhereCompanyAllowFinancialAcccounts}]"

        End With
    End Sub
    
    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()

        ' The CopyAndEdit menu is offered only on read-only documents.
        If Me.ReadOnly Then
            Host.ToolBar.Add(Menus("CopyAndEdit"), True, 0)
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' The document-type dimension decides which related-documents container is visible. The
        ' first pair of type items shows the sales container, the second pair shows the purchase
        ' container, and any other type hides both.
        Dim docType As Long = Properties("FinancialDocument_Type_Dimension_ID").Value
        If docType = Portal.GetItemIDbyGUID("df2d2442-c391-45f7-8ca2-e729f615e749") _
        OrElse docType = Portal.GetItemIDbyGUID("84826a5b-f3bc-49af-af1d-a37e7fea5eda") Then

            CType(Host.ControlContainer("ContainerSalesDocuments"), Container).Visible = True
            CType(Host.ControlContainer("ContainerPurchaseDocuments"), Container).Visible = False

            Exit Sub

        ElseIf docType = Portal.GetItemIDbyGUID("ed29e79a-4fdf-47b8-8805-35ef745cd1de") _
            OrElse docType = Portal.GetItemIDbyGUID("94b93493-3580-456e-8b6f-fb0f1517c115") Then
            CType(Host.ControlContainer("ContainerSalesDocuments"), Container).Visible = False
            CType(Host.ControlContainer("ContainerPurchaseDocuments"), Container).Visible = True
        Else
            CType(Host.ControlContainer("ContainerSalesDocuments"), Container).Visible = False
            CType(Host.ControlContainer("ContainerPurchaseDocuments"), Container).Visible = False
        End If
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        Try
            ' Puts the Difference item into a new cell of the entries grid toolbar and computes
            ' its first value. Any exception is swallowed, for example when the layout has no such
            ' grid.
            Dim tg As TreeGrid = CType(Host.Control("TGAccountingEntries"), TreeGrid)
            Dim groupIndex As Integer = tg.ToolBar.AddCell(False)
            tg.ToolBar.Add(Menus("Difference"), True, groupIndex)
            RefreshDifference()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets the header rate and whether it can be edited. It is called when the currency changes.
    ''' Without a host it does nothing.
    ''' </summary>
    Private Function SetCurrencyRate() As Decimal
        If Host Is Nothing Then Exit Function

        Dim table As Table = CType(Host.Control("TGAccountingEntries"), TreeGrid).InnerTable
        Dim bpCompanyId As Long = Properties("FinancialDocument_Company_ID").Value
        Dim companyCurrency As Long = GetCompanyCurrency()
        Dim currencyItem As Long = Properties("Runtime_Currency_ID").Value

        Dim propUserCurrencyRate As BusinessProperty = Properties("Runtime_Input_CurrencyRate")

        ' With no entries yet, the rate is the calculator's cross rate from the document currency
        ' to the company currency, for the company and document date. Without a company it exits
        ' and the rate is left as it was. The rate is editable only when the two currencies
        ' differ.
        If table.RowCount = 0 Then
            If bpCompanyId = 0 Then
                Exit Function
            End If

            propUserCurrencyRate.ManagedValue = CurrencyCalculatorFactory.Instance.GetCrossRate(currencyItem, companyCurrency, bpCompanyId, DocumentDate)

            If currencyItem = companyCurrency Then
                propUserCurrencyRate.ReadOnly = True
            Else
                propUserCurrencyRate.ReadOnly = False
            End If

        Else
            ' Once entries exist, the same currency forces a locked rate of 1. A foreign currency
            ' takes the rate of the first grid row and stays editable.
            If currencyItem = companyCurrency Then
                propUserCurrencyRate.ManagedValue = 1
                propUserCurrencyRate.ReadOnly = True
            Else
                propUserCurrencyRate.ManagedValue = CType(table.GetValue(0, "FinancialDocumentItem_Input_CurrencyRate"), Decimal)
                propUserCurrencyRate.ReadOnly = False
            End If
        End If
    End Function
    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)
        ' RefreshingData recomputes the balance. After a refresh, the currency is locked whenever
        ' the grid has at least one row: 0 rows leaves it editable, 3 rows locks it.
        If sender.Name = "TGAccountingEntries" Then
            Select Case e.Name
                Case "RefreshingData"
                    RefreshDifference()
                Case "AfterRefreshingData"
                    Dim tg As TreeGrid = CType(sender, TreeGrid)
                    Properties("Runtime_Currency_ID").ReadOnly = tg.InnerTable.RowCount <> 0
            End Select
        End If
    End Sub
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)

        ' With sub-requests suppressed, none of the dependent values below are recalculated.
        If SuppressSubRequests Then Exit Sub


        Select Case sender.Name
            Case "FinancialDocument_Company_ID"
                If Me.Host IsNot Nothing Then
                    Dim table As Table = CType(Host.Control("TGAccountingEntries"), TreeGrid).InnerTable
                    ' A newly chosen company resets the currency to its own currency only while
                    ' there are no entries. The rate is then recomputed from the current currency
                    ' even without a host.
                    If Not sender.IsEmpty AndAlso table.RowCount = 0 Then
                        Properties("Runtime_Currency_ID").Value = GetCompanyCurrency()
                    Else
                        '1. if the company is not changed and the user clears the company-> do nothing
                    End If
                End If

                Properties("Runtime_Input_CurrencyRate").Value = CurrencyCalculatorFactory.Instance.GetCrossRate(CType(Properties("Runtime_Currency_ID").Value, Long), GetCompanyCurrency(), Me.CompanyId, DocumentDate)

            Case "Runtime_Currency_ID"
                SetCurrencyRate()
            Case "FinancialDocument_Date"
                ' A locked rate, as for the same currency or with transfers, is kept when the date
                ' changes. Only an editable rate is refreshed for the new date.
                If Not Properties("Runtime_Input_CurrencyRate").ReadOnly Then
                    Properties("Runtime_Input_CurrencyRate").Value = CurrencyCalculatorFactory.Instance.GetCrossRate(CType(Properties("Runtime_Currency_ID").Value, Long), GetCompanyCurrency(), Me.CompanyId, DocumentDate)
                End If
        End Select

    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        Select Case sender.Name
            Case "Runtime_Input_CurrencyRate", "FinancialDocument_Date"
                ' These checks apply only to saved documents. A change is refused while any open
                ' window shows an item of this document, because that item would still hold the
                ' old rate or date.
                If Not ID = 0 Then
                    For Each bi As BusinessItem In Application.BusinessItems().GetWindowedItems()
                        If bi.Properties.Exists("FinancialDocumentItem_FinancialDocument_ID") AndAlso CType(bi.Properties("FinancialDocumentItem_FinancialDocument_ID").Value, Long) = ID Then
                            cancel = True
                            MsgBox("NoCurrencyRateChange", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                            Exit Sub
                        End If
                    Next

                    ' An unbalanced document cannot be saved, so the rate or date change is
                    ' refused before anything is changed.
                    If Not CanSave() Then
                        cancel = True
                        MsgBox("RateChangeRequiresSavingDocument", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                        Exit Sub
                    End If

                    If Not Me.Host Is Nothing AndAlso Not Me.Host.Control("TGAccountingEntries") Is Nothing Then
                        'save the document automatically after the change
                        Me.Host.Control("TGAccountingEntries").Enabled = False
                        If m_AutoSaveTimer Is Nothing Then
                            m_AutoSaveTimer = New System.Windows.Forms.Timer
                        End If
                        m_AutoSaveTimer.Interval = 500
                        m_AutoSaveTimer.Start()
                    End If
                End If
        End Select

    End Sub


    Private WithEvents m_AutoSaveTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Each timer is used once: it is stopped, disposed and cleared, so the next validation creates
    ''' a fresh one.
    ''' </summary>
    Private Sub m_AutoSaveTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_AutoSaveTimer.Tick
        'save the document automatically
        Try
            m_AutoSaveTimer.Stop()
            m_AutoSaveTimer.Dispose()
            m_AutoSaveTimer = Nothing

            ' Saves only while the grid is still disabled by the validation step. The grid is
            ' re-enabled only when Save returns True, so a failed save leaves it disabled.
            ' Exceptions are logged with this document.
            If Not Host Is Nothing AndAlso Not Host.Control("TGAccountingEntries") Is Nothing _
                AndAlso Not Host.Control("TGAccountingEntries").Enabled AndAlso Save() Then
                Host.Control("TGAccountingEntries").Enabled = True
            End If
        Catch ex As Exception
            Portal.Trace.Log(ex, "Failed to automatically save a collective financial document after the course or date have been changed.", Me)
        End Try
    End Sub

    ''' <summary>
    ''' The last computed balance read by CanSave. It starts at zero, so a document is saveable
    ''' until RefreshDifference reports otherwise.
    ''' </summary>
    Private m_diff As Decimal = 0.0
    Private Sub RefreshDifference()
        Try
            Dim mi As InfoMenuItem = CType(Menus("Difference"), InfoMenuItem)
            ' Starting from ID means a new document (ID 0) shows a difference of zero without a
            ' query. A saved one uses the stored sum of amount times account sign, so 100 × 1 plus
            ' 100 × -1 gives 0.
            Dim diff As Decimal = ID
            If diff <> 0 Then
                diff = CType(Portal.GetSQLValue("SELECT SUM(FinancialDocumentItem_Amount*FinancialDocumentItem_FinancialAccountSign) FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & ID), Decimal)
            End If
            ' The caption shows the total with two decimals, so 1234.5 becomes "1,234.50" under
            ' the current culture's separators. Zero is green and anything else is red, and both
            ' save menus follow CanSave. Any failure is swallowed, leaving the caption and m_diff
            ' unchanged.
            mi.CurrentCaption = GetCaptionByKey("Difference") & ": " & diff.ToString("#,##0.00")
            If diff = 0 Then
                mi.ForeColor = Color.Green
            Else
                mi.ForeColor = Color.Red
            End If
            m_diff = diff
            Menus("MySaveAndClose").Enabled = CanSave()
            Menus("SaveAndNew_local").Enabled = CanSave()
        Catch
        End Try
    End Sub

    Protected Overrides Function CanSave() As Boolean
        Return m_diff = 0
    End Function

    Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal PropertyResolver As System.Collections.Hashtable)
        MyBase.OnSaveInternal(dbs, PropertyResolver)

        ' Entry updates run only for saved, visible documents, after the base save has added the
        ' header to the script.
        If ID = 0 Then Exit Sub
        If Not Visible Then Exit Sub

        ' Only items of the accounting-entry object type are rewritten. A changed rate is copied
        ' into each of them. When only the date changed, each entry recalculates its own rates.
        ' Each entry is saved into the same DBScript, so it is written together with the header.
        If Properties("Runtime_Input_CurrencyRate").HasChanged OrElse Properties("FinancialDocument_Date").HasChanged Then
            'currency rate must change for all entries
            Dim bo As Long = Portal.GetItemIDbyGUID(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid)
            Dim tbl As OblaTec.BW2Browser.Tools.Table = GetTable("SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_BOID=" & bo & " AND FinancialDocumentItem_FinancialDocument_ID=" & ID)
            If tbl.RowCount > 0 Then
                For i As Integer = 0 To tbl.RowCount - 1
                    Dim itemId As Long = tbl.GetValue(i, "FinancialDocumentItem_ID")
                    Dim bp As AccountingEntry = CType(OpenItem(itemId, bo, BusinessItem.OpenStyle.OpenForWrite), AccountingEntry)

                    If Me.Properties("Runtime_Input_CurrencyRate").HasChanged Then
                        bp.Properties("FinancialDocumentItem_Input_CurrencyRate").Value = Me.Properties("Runtime_Input_CurrencyRate").Value
                    Else
                        bp.UpdateCurrencyRates()
                    End If
                    bp.SaveAndCloseToDBScript(dbs, False)
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds and saves the document header first, so that bi.ID exists for the entry's document
    ''' reference. It then creates one accounting entry for the given account, amount and text. The
    ''' entry is not saved here; it is returned with the document as a two-element array.
    ''' </summary>
    Public Shared Function CreateCollectiveDocument(ByVal CompanyId As Long, ByVal companySiteId As Long, ByVal TransactionDate As Date, ByVal Amount As Decimal, ByVal CurrencyID As Long, ByVal TextReference As String, ByVal IsCredit As Boolean, ByVal FinancialAccountId As Long, ByVal CurrencyRate As Decimal) As BusinessItem()
        Dim bi As BusinessItem = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem("cea78745-81f2-4dc7-af41-b307bb5b34bf", True)
        bi.Properties("FinancialDocument_Company_ID").ManagedValue = CompanyId
        bi.Properties("FinancialDocument_CompanySite_ID").ManagedValue = companySiteId
        bi.Properties("FinancialDocument_Date").ManagedValue = TransactionDate
        bi.Properties("FinancialDocument_Text").ManagedValue = TextReference
        bi.Properties("Runtime_Currency_ID").ManagedValue = CurrencyID
        bi.Properties("Runtime_Input_CurrencyRate").ManagedValue = CurrencyRate
        bi.Save()

        Dim aeis As BusinessItem
        ' IsCredit only chooses which of two accounting-side dimension items the entry gets. Both
        ' branches are otherwise identical.
        If IsCredit Then
            aeis = bi.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid, False)
            aeis.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = bi.ID
            aeis.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = FinancialAccountId
            aeis.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
            aeis.Properties("FinancialDocumentItem_AmountDisplay").Value = Amount
            aeis.Properties("FinancialDocumentItem_Text").Value = TextReference
        Else
            aeis = bi.CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid, False)
            aeis.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = bi.ID
            aeis.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = FinancialAccountId
            aeis.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = OblaTec.BW2Browser.Portal.CurrentInstance.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
            aeis.Properties("FinancialDocumentItem_AmountDisplay").Value = Amount
            aeis.Properties("FinancialDocumentItem_Text").Value = TextReference
        End If

        Return New BusinessItem() {bi, aeis}
    End Function

End Class
End Namespace
