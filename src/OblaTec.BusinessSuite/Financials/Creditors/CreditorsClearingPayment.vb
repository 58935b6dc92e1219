' Lets the user collect creditor purchase documents that offset each other and then post them as
' one clearing. TG1 lists candidate documents and TG2 lists the chosen ones. The ID list m_ids is
' the only record of the selection, and RefreshData turns it into NOT IN and IN filters for the
' two grids. Each reload of TG2 runs RefreshSaldo, which totals the selected amounts into the
' saldo runtime properties. RefreshButtons then enables at most one closing action, chosen by the
' sign of that total. Each closing action builds ClearingParameters from TG2's rows, passes them
' to the clearing service and closes the form.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports Nortavex
Imports Nortavex.Finance
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Financials.ClearingPayment
Imports Nortavex.Business.Finance.Clearing
Imports System.ComponentModel

Namespace Financials.Creditors
  ''' <exclude/>
  Public Class CreditorsClearingPayment
    Inherits BusinessSuiteBase

#Region "Properties"
    ''' <summary>
    ''' The four ID properties read the runtime values registered in OnCreate and feed the
    ''' ClearingParameters constructor.
    ''' </summary>
    Public ReadOnly Property CompanyId As Int64
      Get
        Return CType(Properties("Runtime_Company_ID").Value, Int64)
      End Get
    End Property
    Public ReadOnly Property CompanySiteId As Int64
      Get
        Return CType(Properties("Runtime_CompanySite_ID").Value, Int64)
      End Get
    End Property
    Public ReadOnly Property AccountId As Int64
      Get
        Return CType(Properties("Runtime_Account_ID").Value, Int64)
      End Get
    End Property
    Public ReadOnly Property CurrencyId As Int64
      Get
        Return CType(Properties("Runtime_Currency_ID").Value, Int64)
      End Get
    End Property

    ''' <summary>
    ''' Takes every row currently loaded in TG2 as a (document ID, business object ID) pair, so the
    ''' clearing covers exactly what the selected grid shows. The menu handlers call it only after
    ''' the user has confirmed a date or parameters.
    ''' </summary>
    Private Function CreateClearingParameters() As ClearingParameters
      Dim parameters As New ClearingParameters(CompanyId, CompanySiteId, AccountId, CurrencyId)
      Dim innerTable As Table = CType(Host.Control("TG2"), TreeGrid).InnerTable
      For i As Integer = 0 To innerTable.RowCount - 1
        parameters.AddDocumentId(New ObjectModel.ItemUniqueId(innerTable.GetValueAsInt64(i, "PurchaseDocument_ID"), innerTable.GetValueAsInt64(i, "PurchaseDocument_BOID")))
      Next

      Return parameters
    End Function

    ''' <summary>
    ''' The result is both the default and the lower bound for the date the user may choose in the
    ''' closing actions.
    ''' </summary>
    Private Function GetEarliestPossibleClearingDate() As Date
      Dim totalDocumentDate As Date = New CreditorClearingPaymentMethods(Portal).GetEarliestPossibleClearingDate(CType(Host.Control("TG2"), TreeGrid).InnerTable)
      Return totalDocumentDate
    End Function

#End Region

#Region "Local Declarations"
    ''' <summary>
    ''' Holds the IDs of the selected documents; ArrayList.Remove drops only the first matching
    ''' entry.
    ''' </summary>
    Private m_ids As Collections.ArrayList = New Collections.ArrayList
    ''' <summary>
    ''' Created in OnBeforeLayout and disposed in OnDispose; RefreshButtons applies it to the
    ''' balance display.
    ''' </summary>
    Private m_font As System.Drawing.Font
    ''' <summary>
    ''' -1 means the TG2 toolbar cells have not been created yet, so OnLayout adds them only once
    ''' even when layout runs again.
    ''' </summary>
    Private m_CellNoSaldo As Integer = -1
    Private m_CellNo As Integer = -1

#End Region

#Region "Overrides"
    <Description("Initialisierung der Properties und Menues.")>
    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      Properties.Add("Runtime_Account_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      Properties.Add("Runtime_CompanySite_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True)
      Properties.Add("Runtime_DebtorRelationGuid", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
      ' The two saldo properties are written by RefreshSaldo and read by RefreshButtons and by the
      ' cost-reduction handler.
      Properties.Add("Runtime_Saldo_Total", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
      Properties.Add("Runtime_Saldo_Negativ", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
      Menus.Add("SavePaymentClose", "SavePaymentClose", "flag-complete")
      Menus.Add("AddItems", "AddItemToPayment", "arrowdown")
      Menus.Add("RemoveItem", "RemoveItemFromPayment", "arrowup")
      Menus.Add("CreateCostReduction", "CloseWithCreateCostReduction", "FinReceivablesAdd")
      Menus.Add("CreateAdditionalCost", "CloseWithCreateAdditionalCost", "FinReceivablesDeduct")
      ' This label item sizes itself to its text; the "Saldo" item added next shows the formatted
      ' balance that RefreshButtons sets.
      Dim mi = Menus.AddInfoMenuItem("Saldo:", "Saldo:", "")
      mi.SetSize(0)
      mi.AutoSize = True
      mi.Alignment = TextAlignment.Left
      Menus.AddInfoMenuItem("Saldo", "")
    End Sub

    Protected Overrides Sub OnBeforeLayout()
      'Laden der bisherigen Rechnungen, die der DebRelGuid zugeordnet wurden.
      MyBase.OnBeforeLayout()
      ' "1=0" never matches, so TG2 stays empty until RefreshData replaces this restriction.
      CType(Host.Control("TG2"), TreeGrid).SQLAdditionalRestrictions("Relations") = "1=0"
      m_font = New Font(Application.CurrentStyle.FontName, 10, FontStyle.Bold, GraphicsUnit.Point)
      ' When a relation GUID is given, documents already tied to it are preloaded: released,
      ' creditor-active, not in a payment order and of a clearable type. Single quotes in the GUID
      ' are doubled so it stays inside the SQL literal.
      If Properties("Runtime_DebtorRelationGuid").IsEmpty = False Then
        Dim DeborRelationGuid As String = CType(Properties("Runtime_DebtorRelationGuid").Value, String)

        Dim sql As String = "[{SQLTemplate.PurchaseDocuments.SelectPurchaseDocumentsStandard}] 
WHERE [{SQLTemplate.PurchaseDocuments.WhereStatusCreditorActive}] 
AND PurchaseDocument_Status_Dimension_ID=" & Nortavex.Business.Constants.Purchase.Dimensions.DocumentStatusReleased.Id & "AND PurchaseDocument_Edit_Status_Dimension_ID=" & Nortavex.Business.Constants.Purchase.Dimensions.EditStatusReleased.Id &
"AND COALESCE (PurchaseDocument_Invoice_Status_Dimension_ID, 0) <> " & Nortavex.Business.Constants.Purchase.Dimensions.InvoiceStatusInPaymentOrder.Id &
" AND PurchaseDocument_BOID IN (" & String.Join(",", Nortavex.Business.Constants.Purchase.Groups.ClearableCreditorDocuments.MemberIds) & ") 
AND PurchaseDocument_DebtorRelationGuid='" & Replace(DeborRelationGuid, "'", "''") & "'"
        Dim table As Table = GetTable(ReplaceSQL(sql))
        For i As Integer = 0 To table.RowCount - 1
          m_ids.Add(CType(table.GetValue(i, "PurchaseDocument_ID"), Int64))
        Next
        RefreshData()
      End If
    End Sub

    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()
      Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid) 'alle
      Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid) 'ausgewählte
      Dim accountId As Int64 = CType(Properties("Runtime_Account_ID").Value, Int64)
      ' Each filter is set only if its key is missing and its ID is nonzero. OnSyncUIState uses
      ' different keys (the property names), so both filters can be present together.
      If TG1.SQLAdditionalRestrictions.ContainsKey("Accounts") = False Then
        If accountId <> 0 Then TG1.SQLAdditionalRestrictions("Accounts") = "PurchaseDocument_Account_ID=" & accountId
      End If
      Dim currencyId As Int64 = CType(Properties("Runtime_Currency_ID").Value, Int64)
      If TG1.SQLAdditionalRestrictions.ContainsKey("Currency") = False Then
        If currencyId <> 0 Then TG1.SQLAdditionalRestrictions("Currency") = "PurchaseDocument_Currency_ID=" & currencyId
      End If

      Dim companySiteId As Int64 = CType(Properties("Runtime_CompanySite_ID").Value, Int64)
      If TG1.SQLAdditionalRestrictions.ContainsKey("CompanySite") = False Then
        If companySiteId <> 0 Then TG1.SQLAdditionalRestrictions("CompanySite") = "PurchaseDocument_CompanySite_ID=" & companySiteId
      End If

      TG1.EnableActions = False
      TG2.EnableActions = False
      ' The toolbar cells are created once, but the items are added into the stored cells on every
      ' layout.
      If m_CellNo < 0 Then
        m_CellNoSaldo = TG2.ToolBar.AddCell(False)
        m_CellNo = TG2.ToolBar.AddCell(False)
      End If
      With TG2.ToolBar
        Dim cell As Integer
        cell = m_CellNoSaldo
        .AddSeparator(cell)
        .Add(Menus("Saldo:"), True, cell)
        .Add(Menus("Saldo"), True, cell)
        .Add(Menus("SavePaymentClose"), True, m_CellNo)
        .Add(Menus("CreateAdditionalCost"), True, m_CellNo)
        .Add(Menus("CreateCostReduction"), True, m_CellNo)
      End With
    End Sub

    Protected Overrides Sub OnDispose()
      MyBase.OnDispose()
      ' Releases the font created in OnBeforeLayout.
      m_font.Dispose()
      m_font = Nothing
    End Sub

    Protected Overrides Sub OnSyncUIState(sender As BusinessProperty)
      MyBase.OnSyncUIState(sender)
      ' A Nothing sender skips the re-filtering; only account or currency changes re-filter and
      ' reload both grids.
      If Not sender Is Nothing Then
        If sender.Name = "Runtime_Account_ID" OrElse sender.Name = "Runtime_Currency_ID" Then
          Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
          Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
          AddSQLRestriction(TG1, "Runtime_Account_ID", "PurchaseDocument_Account_ID")
          AddSQLRestriction(TG2, "Runtime_Account_ID", "PurchaseDocument_Account_ID")
          AddSQLRestriction(TG1, "Runtime_Currency_ID", "PurchaseDocument_Currency_ID")
          AddSQLRestriction(TG2, "Runtime_Currency_ID", "PurchaseDocument_Currency_ID")
          TG1.RefreshData()
          TG2.RefreshData()
        End If
      End If
    End Sub

    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
      MyBase.OnControlEvent(sender, e)
      ' A double-click moves documents: a click in TG1 adds them and a click in TG2 removes the
      ' selected one.
      If sender.Name = "TG1" AndAlso e.Name = "DoubleClickRow" Then
        AddItems()
        e.Handled = True
      ElseIf sender.Name = "TG2" AndAlso e.Name = "DoubleClickRow" Then
        RemoveItems()
        e.Handled = True
      ElseIf sender.Name = "TG1" AndAlso (TypeOf (e) Is TreeGrid.OnShowContextMenu) Then
        If (CType(e, TreeGrid.OnShowContextMenu)).IsLink = False Then
          If CType(sender, TreeGrid).InnerTable.RowCount > 0 Then
            Dim MB As New MenuBar
            MB.Add(Menus("AddItems"))
            CType(sender, TreeGrid).RowContextMenu = MB
            e.Handled = True
          End If
        End If
      ElseIf sender.Name = "TG2" AndAlso (TypeOf (e) Is TreeGrid.OnShowContextMenu) Then
        If (CType(e, TreeGrid.OnShowContextMenu)).IsLink = False Then
          If Menus("RemoveItem").Enabled Then
            Dim MB As New MenuBar
            MB.Add(Menus("RemoveItem"))
            CType(sender, TreeGrid).RowContextMenu = MB
          End If
          e.Handled = True
        End If

      End If
      ' A reload of TG2 recalculates the balance, which links the grid contents to the saldo
      ' properties and the button states.
      If e.Name = "RefreshingData" AndAlso sender.Name = "TG1" Then Menus("AddItems").Enabled = CType(sender, TreeGrid).InnerTable.RowCount > 0
      If e.Name = "RefreshingData" AndAlso sender.Name = "TG2" Then RefreshSaldo()
    End Sub

    Protected Overrides Sub OnMenuItemClick(key As String, button As Windows.Forms.MouseButtons)
      MyBase.OnMenuItemClick(key, button)
      Select Case key
        Case "SavePaymentClose"
          Dim earliestClearingDate As Date = GetEarliestPossibleClearingDate()
          ' The prompt defaults to the earliest possible date and does not allow earlier ones. A
          ' result of Date.MinValue is treated as cancel and nothing is posted.
          Dim selectedDate As Date = OblaTec.BW2Browser.Application.InputDate(Me, "EnterClearingPaymentDate", earliestClearingDate, earliestClearingDate, Date.MaxValue, "EnterClearingPaymentDateTitle", "msgbox2", Nothing)
          If selectedDate > Date.MinValue Then
            Dim clearingService As ICreditorClearingService = ContainerFactory.GetItem(Of ICreditorClearingService)()
            Dim parameters As ClearingParameters = CreateClearingParameters()
            ' The time part is dropped so the clearing is booked on a calendar date.
            parameters.ClearingDate = selectedDate.Date
            clearingService.ClearDocuments(parameters)
            Close()
          End If
        Case "AddItems"
          AddItems()
        Case "RemoveItem"
          RemoveItems()
        Case "CreateCostReduction"
          Dim amountTotal As Decimal = CType(Properties("Runtime_Saldo_Total").Value, Decimal)
          Dim amountNegativ As Decimal = CType(Properties("Runtime_Saldo_Negativ").Value, Decimal)
          ' Total equals minus negativ when the balance comes only from second-group documents
          ' counted in the negative sum. For example, a single such document of 100 gives total
          ' -100 and negativ 100, so the action is refused.
          If amountTotal = -amountNegativ Then
            Throw New LocalizableException("ClosingDocumentNoPaymentException", "There is no payment for invoice. You  should create a credit note from the invoice(s) and close the invoice(s) with these credit notes.")
          End If
          Dim earliestDate As Date = GetEarliestPossibleClearingDate()
          ' GetValues asks the user for the booking parameters and returns Nothing on cancel. The
          ' OpenBalance carries the remaining total so the clearing service books the difference
          ' to the chosen account.
          Dim paraClearing As SettleDocumentsParameters.Parameters = SettleDocumentsParameters.GetValues(Me, CompanyId, Nortavex.Business.Constants.Purchase.Objects.ExpenseReduction.Id, earliestDate)
          If IsNothing(paraClearing) = False Then
            Dim parameters As ClearingParameters = CreateClearingParameters()
            parameters.ClearingDate = paraClearing.PaymentDate
            Dim openBalance As New OpenBalance(Me.Properties("Runtime_Saldo_Total").ValueAsDecimal, paraClearing.FinancialAccountId, paraClearing.Text, paraClearing.FixedTaxcodeId)
            Dim clearingService As ICreditorClearingService = ContainerFactory.GetItem(Of ICreditorClearingService)()
            clearingService.ClearDocuments(parameters, openBalance)
            Close()
          End If
        ' Mirrors the cost-reduction branch with the additional-expense object; RefreshButtons
        ' enables it only for a positive total.
        Case "CreateAdditionalCost"
          Dim earliestDate As Date = GetEarliestPossibleClearingDate()
          Dim paraClearing As SettleDocumentsParameters.Parameters = SettleDocumentsParameters.GetValues(Me, CompanyId, Nortavex.Business.Constants.Purchase.Objects.AdditionalExpense.Id, earliestDate)
          If IsNothing(paraClearing) = False Then
            Dim parameters As ClearingParameters = CreateClearingParameters()
            parameters.ClearingDate = paraClearing.PaymentDate
            Dim openBalance As New OpenBalance(Me.Properties("Runtime_Saldo_Total").ValueAsDecimal, paraClearing.FinancialAccountId, paraClearing.Text, paraClearing.FixedTaxcodeId)
            Dim clearingService As ICreditorClearingService = ContainerFactory.GetItem(Of ICreditorClearingService)()
            clearingService.ClearDocuments(parameters, openBalance)
            Close()
          End If
      End Select
    End Sub

#End Region

#Region "Methods"
    <Description("Aktueller Zustand in Grid TG1 und TG2 darstellen.")>
    Private Sub RefreshData()
      Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
      Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
      ' An empty selection joins to an empty string, which the next check treats as "nothing
      ' selected".
      Dim idStr As String = Join(m_ids.ToArray, ",")
      ' With no selection, TG1 has no relation filter and TG2 shows nothing; otherwise the two
      ' grids split the documents exactly by m_ids.
      If idStr = "" Then
        TG1.SQLAdditionalRestrictions("Relations") = ""
        TG2.SQLAdditionalRestrictions("Relations") = "1=0"
      Else
        TG1.SQLAdditionalRestrictions("Relations") = "PurchaseDocument_ID NOT IN (" & idStr & ")"
        TG2.SQLAdditionalRestrictions("Relations") = "PurchaseDocument_ID IN (" & idStr & ")"
      End If
      TG1.RefreshData()
      TG2.RefreshData()
      ' Called here so that states based on m_ids apply at once; the states based on the balance
      ' update again when TG2's RefreshingData event runs RefreshSaldo.
      RefreshButtons()
    End Sub

    <Description("Saldo des Buchungsbelegs aktualisieren.")>
    Private Sub RefreshSaldo()
      Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
      Dim totalSum As Decimal = 0
      Dim negativSum As Decimal = 0
      ' Example: a first-group row of 500 and a second-group row of 500 give total 500 - 500 = 0
      ' and negativ 500, which enables SavePaymentClose.
      For ti = 0 To TG2.InnerTable.RowCount - 1
        Dim aw As Decimal = CDec(TG2.InnerTable.GetValue(ti, "PurchaseDocument_AmountTotal"))
        Dim bo As OblaTec.BW2Browser.Infos.BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CType(TG2.InnerTable.GetValue(ti, "PurchaseDocument_BOID"), Int64))
        ' First-group rows add their amount, second-group rows subtract it, and any other type
        ' counts as zero.
        If bo.IsInGroup("4cc37df5-22b3-4e5f-b6d2-7e5a0ea0daab") Then
          'nothing
        ElseIf bo.IsInGroup("6695f1e8-8e7c-4bf0-9cde-94aa4f77da55") Then
          ' One business object of the second group is subtracted from the total but left out of
          ' the negative sum.
          If bo.GUID <> "ac8b765d-575b-4ece-8582-4d6918bb1d90" Then
            negativSum += aw
          End If
          aw = -aw
        Else
          aw = 0
        End If
        totalSum += aw
      Next
      Properties("Runtime_Saldo_Total").Value = totalSum
      Properties("Runtime_Saldo_Negativ").Value = negativSum
      RefreshButtons()
    End Sub

    ''' <summary>
    ''' The restriction is keyed by the property name. A zero ID clears it; otherwise rows with a
    ''' NULL column or a matching ID are kept.
    ''' </summary>
    Private Sub AddSQLRestriction(TG As TreeGrid, propname As String, sqlname As String)
      Dim accountId As Int64 = CType(Properties(propname).Value, Int64)
      If accountId = 0 Then
        TG.SQLAdditionalRestrictions(propname) = ""
      Else
        TG.SQLAdditionalRestrictions(propname) = sqlname & " IS NULL OR " & sqlname & "=" & accountId
      End If
    End Sub

    Private Sub RefreshButtons()
      Dim total As Decimal = CType(Properties("Runtime_Saldo_Total").Value, Decimal)
      Dim negativ As Decimal = CType(Properties("Runtime_Saldo_Negativ").Value, Decimal)
      Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
      ' At most one closing action is enabled, chosen by the sign of the total. Each needs a
      ' non-empty selection, and cost reduction also needs a nonzero negative sum.
      Menus("CreateCostReduction").Enabled = (total < 0 AndAlso negativ <> 0 AndAlso m_ids.Count <> 0)
      Menus("CreateAdditionalCost").Enabled = (total > 0 AndAlso m_ids.Count <> 0)
      Menus("SavePaymentClose").Enabled = (total = 0 AndAlso m_ids.Count <> 0)
      Menus("RemoveItem").Enabled = (m_ids.Count <> 0)
      Menus("AddItems").Enabled = (TG1.InnerTable.RowCount > 0)

      Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
      Dim smi As InfoMenuItem = CType(Menus("Saldo"), InfoMenuItem)
      smi.Font = m_font
      ' The balance shows blue for an empty selection or a positive total, dark green when
      ' balanced and firebrick when negative.
      If m_ids.Count = 0 Then
        smi.ForeColor = Color.Blue
        smi.CurrentCaption = "0.00"
      ElseIf total = 0 Then
        smi.ForeColor = Color.DarkGreen
        smi.CurrentCaption = Format(total, "#,##0.00")
      Else
        If total < 0 Then
          smi.ForeColor = Color.Firebrick
        ElseIf total > 0 Then
          smi.ForeColor = Color.Blue
        End If
        smi.CurrentCaption = Format(total, "#,##0.00")
      End If
      smi = Nothing
    End Sub

#Region "Aktionen"
    <CallableAction()>
    Public Sub AddItems()
      Dim TG1 As TreeGrid = CType(Host.Control("TG1"), TreeGrid)
      ' The relation GUID is read from TG1's table without a row index. Every loaded TG1 row with
      ' the same GUID is then moved, so related documents join the selection together.
      Dim DebtorRelationGuid As String = CType(TG1.InnerTable.GetValue("PurchaseDocument_DebtorRelationGuid"), String)
      With TG1.InnerTable
        For ti = 0 To .RowCount - 1
          If CType(.GetValue(ti, "PurchaseDocument_DebtorRelationGuid"), String) = DebtorRelationGuid Then
            m_ids.Add(CType(.GetValue(ti, "PurchaseDocument_ID"), Int64))
          End If
        Next
      End With
      RefreshData()
    End Sub

    <CallableAction()>
    Public Sub RemoveItems()
      Dim TG2 As TreeGrid = CType(Host.Control("TG2"), TreeGrid)
      ' Removes only the selected document; other documents with the same relation GUID stay
      ' selected.
      m_ids.Remove(TG2.SelectedItemID)
      RefreshData()
    End Sub

#End Region

#End Region

  End Class
End Namespace
