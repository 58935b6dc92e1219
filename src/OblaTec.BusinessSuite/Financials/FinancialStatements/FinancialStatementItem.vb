' Actions on a single bank-statement line: clearing its relations, opening its matching wizard,
' and ignoring it. The actions that change status save this item and then have the
' IFinancialStatementProcessor recompute the parent statement's status.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Processing
Imports Nortavex.BW2Client.Extensions

Namespace Financials.FinancialStatements
Public Class FinancialStatementItem
  Inherits BusinessSuiteBase
  <CallableAction(CallableActionMode.SaveBeforeInvoke)>
  Public Sub DeleteAllItemRelations()
    ' The relation IDs and BOIDs are read into a list first, so the deletes below do not run while
    ' the result is still being read.
    Dim res As List(Of Nortavex.ObjectModel.ItemUniqueId) = Portal.GetTableNoCacheUpdate("SELECT FinancialStatementItemRelation_ID
, FinancialStatementItemRelation_BOID
FROM terpFinancialStatementsItemsRelations
WHERE FinancialStatementItemRelation_FinancialStatementItem_ID = " & ID).GetTableRows().Select(Function(r) New Nortavex.ObjectModel.ItemUniqueId(CType(r("FinancialStatementItemRelation_ID"), Long), CType(r("FinancialStatementItemRelation_BOID"), Long))).ToList()

    For Each item In res
      Portal.DeleteItem(item.Id, item.Boid, Nothing, Nothing)
    Next

    ' With all relations removed, the item is set back to Open and saved before the parent's
    ' status is recomputed.
    Properties("FinancialStatementItem_Status").ManagedValue = FinancialStatementItemStatus.Open
    Save()

    ContainerFactory.GetItem(Of IFinancialStatementProcessor)(Nothing).UpdateFinancialStatementStatus(Parent.UniqueId)
  End Sub

  <CallableAction(CallableActionMode.SaveBeforeInvoke)>
  Public Sub RunWizard()
    ' Matching needs status 0, and any other status only shows an information message.
    If Properties("FinancialStatementItem_Status").ValueAsInt64 <> 0 Then
      ShowInformation(Of IInteractive)("FinancialStatementItemHasWrongStatusForMatching", "Prime", False, Nothing)
    Else
      Dim item As BusinessItem
      item = CreateItem(Constants.Finance.Objects.FinancialStatementItemMatchingWizard.Guid, False)
      item.Properties("Runtime_FinancialStatementItem_ID").Value = ID
      ' Show rather than ShowDialog, so this method returns while the wizard is still open.
      item.Show()
    End If
  End Sub

  <CallableAction(CallableActionMode.SaveBeforeInvoke)>
  Public Sub IgnoreTransaction()
    Dim Amount As Decimal = Properties("FinancialStatementItem_Amount").ValueAsDecimal
    ' Status 1 is rejected as already closed, and a nonzero amount is rejected as well, so only
    ' zero-amount items get past these checks.
    If Properties("FinancialStatementItem_Status").ValueAsInt32 = 1 Then
      Throw New Nortavex.LocalizableException("TransactionAlreadyClosed", "Linking failed, transaction is already closed")
    ElseIf Amount <> 0 Then
      Throw New Nortavex.LocalizableException("AmountWrongly", "Wrong amount")
    Else
      Properties("FinancialStatementItem_Status").ManagedValue = FinancialStatementItemStatus.Open
      Save()
      ContainerFactory.GetItem(Of IFinancialStatementProcessor)(Nothing).UpdateFinancialStatementStatus(Parent.UniqueId)
    End If
  End Sub
End Class
End Namespace
