' Adds an account-plan Excel export and import to a chart-of-accounts item, as buttons in the
' toolbar of its account-structure tree grid. OnCreate registers the two menus, OnLayout places
' those same menus in a new toolbar cell, so it relies on OnCreate having run first.
' OnMenuItemClick routes each click by menu key to the export, which builds one SQL query over the
' structure tree, or to the import, which opens a wizard and then reloads the tree. A separate
' handler keeps the company field's enabled and required state in line with the item-security
' flag.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports Nortavex.Business
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.ObjectModel

Namespace Financials
Public Class FinancialAccountPlan
  Inherits FinancialsBase

#Region "Initialisation, Menu Management & Commands"
  Private m_TgCell As Integer
  Protected Overrides Sub OnCreate()
    ' Both menus are disabled when the item is read-only, and the toolbar buttons added in
    ' OnLayout share these same menu objects.
    Menus.Add(
      "ExportAccountPlan",
      "ExportAccountPlan",
      "excelexport2",
      "ExportAccountPlan"
    ).Enabled = Not [ReadOnly]
    Menus.Add(
      "ImportAccountPlan",
      "ImportAccountPlan",
      "excelimport",
      "ImportAccountPlan"
    ).Enabled = Not [ReadOnly]
  End Sub
  Protected Overrides Sub OnLayout()
    MyBase.OnLayout()
    ' The base layout runs first so that the host controls, including this tree grid, can be
    ' looked up here.
    Dim tgToolBar As ToolBar = CType(Host.Control("TGFinAccountStructures"), TreeGrid).ToolBar
    ' A new toolbar cell groups both buttons; its index is kept in m_TgCell, and Refresh redraws
    ' the toolbar once both are added.
    m_TgCell = tgToolBar.AddCell(False)
    tgToolBar.Add(Menus("ExportAccountPlan"), False, m_TgCell)
    tgToolBar.Add(Menus("ImportAccountPlan"), False, m_TgCell)
    tgToolBar.Refresh()
  End Sub
  Protected Overrides Sub OnMenuItemClick(ByVal sender As String, ByVal Button As MouseButtons)
    ' The base handler sees every click first; only the two keys registered in OnCreate get
    ' handled here.
    MyBase.OnMenuItemClick(sender, Button)
    Select Case sender
      Case "ExportAccountPlan"
        ExportAccountPlan()
      Case "ImportAccountPlan"
        ImportAccountPlan()
    End Select
  End Sub
  Private Sub ExportAccountPlan()
    ' The account-type caption column is chosen by the user's current language, so the export
    ' shows type names in that language.
    Dim NameCaption As String = "Caption_Caption" & Portal.User.CurrentLanguage
    ' A recursive CTE gives each structure node of this chart a TreePath: each segment is a
    ' ROW_NUMBER over NodeOrder padded to two digits, and children append '/' plus their own
    ' segment, so a root numbered 2 with a child numbered 5 gives '02/05'. Two-digit segments keep
    ' text order equal to numeric order up to 99.
    Dim Sql As String = "WITH tChartStructure AS (" &
      " SELECT FinancialAccountStructure_ID," &
      " RIGHT('00' + CAST(ROW_NUMBER() OVER (ORDER BY FinancialAccountStructure_NodeOrder ASC) as nvarchar(max)), 2) AS TreePath" &
      " FROM terpFinancialAccountsStructures" &
      " WHERE FinancialAccountStructure_Parent_FinancialAccountStructure_ID IS NULL" &
      " AND FinancialAccountStructure_AccountChart_Dimension_ID = " & ID &
      " UNION ALL" &
      " SELECT t.FinancialAccountStructure_ID," &
      " tChartStructure.TreePath + '/' + RIGHT('00' + CAST(ROW_NUMBER() OVER (ORDER BY t.FinancialAccountStructure_NodeOrder ASC) as nvarchar(max)), 2) AS TreePath" &
      " FROM tChartStructure" &
      " JOIN terpFinancialAccountsStructures t ON t.FinancialAccountStructure_Parent_FinancialAccountStructure_ID = tChartStructure.FinancialAccountStructure_ID)" & vbCrLf
    ' Nodes linked to a financial account export that account's code, and all other nodes fall
    ' back to the structure's own code.
    Sql &= " SELECT COALESCE(FinancialAccount_Code, FinancialAccountStructure_Code) AS Account_Code" &
      ", Currency_Code AS FinancialAccount_Currency_ID" &
      ", dl.Dimension_Code As FinancialAccountStructure_DetailLevel_Dimension_ID" &
      ", COALESCE(cdt." & NameCaption & ", cdst." & NameCaption & ") As Account_Type"
    ' Rows whose BOID is the general-ledger grouping object are marked 'group', and all other rows
    ' are marked 'entry'.
    Sql &= ", CASE WHEN FinancialAccountStructure_BOID = " & Constants.Finance.Objects.GeneralLedgerGrouping.Id & " THEN 'group' ELSE 'entry' END AS Entry_Type"
    Sql &= ", TaxCode_Code AS FinancialAccount_Default_TaxCode_ID"
    Sql &= ", sd.Dimension_Code As FinancialAccount_Special_Dimension_ID"
    ' One column per translation slot, e.g. CaptionCount 3 gives Caption_Caption01 to 03,
    ' preferring the structure node's caption (c1) over the account's (c2).
    For i As Integer = 1 To Portal.Translation.CaptionCount
      Dim capname As String = "Caption_Caption" & Format(i, "00")
      Sql &= ", COALESCE(c1." & capname & ", c2." & capname & ") AS Caption_Caption" & Format(i, "00")
    Next
    ' Only grouping and entry nodes of this chart are exported, and ordering by TreePath lists
    ' each parent right before its descendants.
    Sql &= vbCrLf & " FROM tChartStructure JOIN terpFinancialAccountsStructures f ON f.FinancialAccountStructure_ID = tChartStructure.FinancialAccountStructure_ID" &
      " LEFT JOIN terpFinancialAccounts ON FinancialAccountStructure_FinancialAccount_ID=FinancialAccount_ID " &
      " LEFT JOIN terpCaptions c1 ON c1.Caption_ID=f.FinancialAccountStructure_ID " &
      " LEFT JOIN terpCaptions c2 ON c2.Caption_ID=FinancialAccount_ID " &
      " LEFT JOIN terpDimensions dl ON dl.Dimension_ID=FinancialAccountStructure_DetailLevel_Dimension_ID " &
      " LEFT JOIN terpCaptions cdt ON cdt.Caption_ID=FinancialAccount_Type_Dimension_ID " &
      " LEFT JOIN terpCaptions cdst ON cdst.Caption_ID=FinancialAccountStructure_Type_Dimension_ID " &
      " LEFT JOIN terpCurrencies ON Currency_ID=FinancialAccount_Currency_ID " &
      " LEFT JOIN terpDimensions sd ON sd.Dimension_ID=FinancialAccount_Special_Dimension_ID " &
      " LEFT JOIN terpTaxCodes ON TaxCode_ID=FinancialAccount_Default_TaxCode_ID " &
      " WHERE FinancialAccountStructure_AccountChart_Dimension_ID = " & ID &
      " AND FinancialAccountStructure_BOID IN (" & Constants.Finance.Objects.GeneralLedgerGrouping.Id & ", " & Constants.Finance.Objects.GeneralLedgerEntry.Id & ")" &
      " ORDER BY TreePath"
    Dim ee As New BW2Browser.SystemSolution.ExcelExport(Me, Sql)
    ee.Export()
  End Sub
  Private Sub ImportAccountPlan()
    Dim item As BusinessItem = CreateItem(Constants.Finance.Objects.ImportChartOfAccountsWizard.Guid, False)
    item.Properties("Runtime_ChartOfAccounts_Dimension_ID").Value = ID
    ' ShowDialog blocks until the wizard closes, so the tree reload below shows the imported rows.
    item.ShowDialog()
    CType(Host.Control("TGFinAccountStructures"), TreeGrid).RefreshData()
  End Sub
#End Region

#Region "Solution Specific"
  Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
    Select Case sender.Name
      Case "AccountChart_ItemSecurityActive"
        ' Turning item security off clears the company, and turning it on makes the company
        ' editable and required.
        If Not SetItemSecurity(CBool(Properties("AccountChart_ItemSecurityActive").Value)) Then
          Properties("AccountChart_Company_ID").Value = String.Empty
        End If
    End Select
    ' The base handler runs after the company value has been adjusted.
    MyBase.OnPropertyChanged(sender, OldValue)
  End Sub
  ''' <summary>
  ''' Returns its argument unchanged, so the caller can toggle the field and branch on the same
  ''' value in one call.
  ''' </summary>
  Private Function SetItemSecurity(ByVal b As Boolean) As Boolean
    Dim bp As BusinessProperty = Properties("AccountChart_Company_ID")
    bp.FindControl().Enabled = b
    bp.RequiresValue = b
    Return b
  End Function
#End Region

End Class
End Namespace
