' Creditor refund document. It takes default company and site from the user's company selector,
' rounds the total amount on entry, and offers actions to pick another account and to release or
' reopen the document, each saving through the posting-period checks of CreditorDocumentBase. Bank
' accounts are further limited by SQL. A shared factory builds a new refund from a stored purchase
' document row, returning Nothing on any failure.
Option Strict On
Imports OblaTec.BusinessSuite.Purchase
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials.Creditors
    Public Class Refund
        Inherits CreditorDocumentBase

        Protected Overrides Sub SetDefaultValues()
            MyBase.SetDefaultValues()

            ' Defaults apply only while the selector is enabled. Company and site are each set
            ' only if the user has permission for that value, so one may be set without the other.
            If OblaTec.BusinessSuite.KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                With OblaTec.BusinessSuite.KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
                    Dim defaultCompanyId As Integer = .CurrentUserCompany
                    Dim defaultCompanySiteId As Integer = .CurrentUserCompanySite
                    'check for default company permission
                    If .DoesUserHaveCompanyPermission(defaultCompanyId, Me.Prefix) Then
                        Me.Properties(Me.Prefix & "Document_Company_ID").Value = defaultCompanyId
                    End If
                    'check for default company site permission
                    If .DoesUserHaveCompanySitePermission(defaultCompanySiteId, Me.Prefix) Then
                        Me.Properties(Me.Prefix & "Document_CompanySite_ID").Value = defaultCompanySiteId
                    End If
                End With
            End If
        End Sub


        Protected Overrides Sub OnPropertyValidate(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            Select Case sender.Name
                Case "PurchaseDocument_AmountTotal"
                    ' Despite its name, oldAmount holds the incoming value; zero is passed through
                    ' unrounded.
                    Dim oldAmount = CDec(NewValue)
                    If oldAmount <> 0 Then
                        Dim currencyIdToRound = Me.CurrencyId
                        ' A document with no currency yet rounds in the base currency.
                        If currencyIdToRound = 0 Then
                            currencyIdToRound = Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id
                        End If
                        Dim roundedAmount = Nortavex.Business.CurrencyCalculatorFactory.Instance.RoundAccountingAmount(oldAmount, currencyIdToRound)
                        ' The value is replaced only when rounding changed it, so an
                        ' already-rounded amount passes through unchanged.
                        If roundedAmount.Difference <> 0 Then
                            NewValue = roundedAmount.Value
                        End If
                    End If
            End Select
        End Sub

        <OblaTec.BW2Browser.BusinessObjects.CallableAction(OblaTec.BW2Browser.BusinessObjects.CallableActionMode.None)>
        Public Sub ChangeAddress()
            With Me.Properties("PurchaseDocument_Account_ID")
                ' The current account is excluded from the browse list. A result of 0 means
                ' nothing was picked, and then the account stays unchanged.
                Dim accountId As Long = Me.Browse(CType(Nortavex.Business.Constants.Accounts.Groups.Accounts, Nortavex.Business.Constants.Info).Guid, , "Account_ID <>" & CLng(.Value))
                If accountId <> 0 Then
                    .ManagedValue = accountId
                End If
            End With
        End Sub

        ''' <summary>
        ''' Sets both the edit status and the document status to Released, then saves. The status
        ''' change makes the base OnBeforeSave check the posting period, and a refusal throws before
        ''' SetReadOnly.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatusReleased()
            ' lock back if needed
            Me.Properties(Me.Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Released
            Me.Properties(Me.Prefix & "Document_Status_Dimension_ID").ManagedValue = BusinessSuite.Purchase.Documents.DocumentBase.DocumentStatus.ID.Released
            Me.Save()
            Me.SetReadOnly()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetEditStatusInProcess()
            ' ReadOnly is cleared after the hook so the edit status can be written; SetReadOnly
            ' runs again after the save.
            Me.OnBeforeSetEditableStatus()
            Me.ReadOnly = False
            ' Only the edit status changes here, which is enough to trigger the posting-period
            ' check on save.
            Me.Properties(Me.Prefix & "Document_Edit_Status_Dimension_ID").ManagedValue = BusinessSuite.SalesPurchaseBase.DocumentEditStatus.ID.Editing
            Me.Save()
            Me.SetReadOnly()
        End Sub

        Protected Overrides Function GetBankAccountUserValidationRuleSql() As String
            ' The base rule is wrapped in parentheses so any OR inside it stays grouped before the
            ' added AND. Bank accounts with either import flag set are excluded.
            Return "(" & MyBase.GetBankAccountUserValidationRuleSql() & ") AND BankAccount_ImportStatementDebitTransactions = 0 AND BankAccount_ImportAccountStatements = 0"
        End Function

        Protected Overrides Function CanBeLinkedToFinancialStatement() As Boolean
            Return True
        End Function

#Region "creator methods"

        ''' <summary>
        ''' Creates a instance of purchase refund
        ''' </summary>
        Private Shared Function CreateRefund( _
              ByVal CompanyId As Int64, _
              ByVal CompanySiteId As Int64, _
              ByVal AccountId As Int64, _
              ByVal AccountContactId As Int64, _
              ByVal CurrencyId As Int64, _
              ByVal CurrencyRate As Decimal, _
              ByVal ProjectId As Int64, _
              ByVal BankAccountId As Int64, _
              ByVal FinancialAccountId As Int64, _
              ByVal RelationGuid As String, _
              ByVal DebtorRelationGuid As String, _
              ByVal Amount As Decimal, _
              ByVal PersonnelId As Int64, _
              ByVal DocumentDate As DateTime, _
              ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessItem) As OblaTec.BW2Browser.BusinessObjects.BusinessItem

            Try
                ' Every field is set on the new, unsaved item; saving is left to the caller.
                Dim i = OblaTec.BW2Browser.Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Purchase.Objects.Refund.Guid, True)

                With i.Properties
                    .Item("PurchaseDocument_Company_ID").Value = CompanyId
                    .Item("PurchaseDocument_CompanySite_ID").Value = CompanySiteId
                    .Item("PurchaseDocument_Account_ID").Value = AccountId
                    .Item("PurchaseDocument_AccountContact_ID").Value = AccountContactId
                    .Item("PurchaseDocument_Currency_ID").Value = CurrencyId
                    .Item("PurchaseDocument_CurrencyRate").Value = CurrencyRate
                    .Item("PurchaseDocument_Project_ID").Value = ProjectId
                    .Item("PurchaseDocument_BankAccount_ID").Value = BankAccountId
                    .Item("PurchaseDocument_FinancialAccount_ID").Value = FinancialAccountId
                    .Item("PurchaseDocument_RelationGuid").Value = RelationGuid
                    .Item("PurchaseDocument_DebtorRelationGuid").Value = DebtorRelationGuid
                    ' The amount is assigned through ManagedValue while the other fields use
                    ' Value.
                    .Item("PurchaseDocument_AmountTotal").ManagedValue = Amount
                    .Item("PurchaseDocument_Personnel_ID").Value = PersonnelId
                    .Item("PurchaseDocument_Date").Value = DocumentDate
                End With

                Return i

            Catch ex As Exception
                ' Any failure is logged against sender, and the method returns Nothing, so callers
                ' must test for it.
                OblaTec.BW2Browser.Portal.CurrentInstance.Trace.Log(ex, sender)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Creates a new refund from the purchase document with the given ID
        ''' </summary>
        Public Shared Function CreateRefundFromPurchaseDocument(
            ByVal DocumentID As Int64,
            ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessItem) _
            As OblaTec.BW2Browser.BusinessObjects.BusinessItem

            Try
                ' A zero ID or a query that does not return exactly one row gives Nothing without
                ' logging.
                If DocumentID = 0 Then Return Nothing

                ' find properties of the current document
                Dim Pdt = OblaTec.BW2Browser.Portal.CurrentInstance.GetTable("SELECT * FROM terpPurchaseDocuments WHERE PurchaseDocument_ID=" & DocumentID)
                If Pdt.RowCount <> 1 Then Return Nothing

                Dim nEditStatusId As Int64 = Pdt.GetValueAsInt64(0, "PurchaseDocument_Edit_Status_Dimension_ID")
                ' Closed or deleted sources throw, but the Catch below logs that and returns
                ' Nothing, so the caller never sees the exception.
                If nEditStatusId = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusClosed.Id OrElse _
                   nEditStatusId = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusDeleted.Id Then

                    Throw New Nortavex.LocalizableException("NewDocumentWrongStatus", "Can not create new document from the document in this status.")
                End If
                ' retreive the values
                Dim nCompanyId As Int64 = CType(Pdt.GetValue("PurchaseDocument_Company_ID"), Int64)
                Dim nCompanySiteId As Int64 = CType(Pdt.GetValue("PurchaseDocument_CompanySite_ID"), Int64)
                Dim nAccountId As Int64 = CType(Pdt.GetValue("PurchaseDocument_Account_ID"), Int64)
                Dim nAccountContactId As Int64 = CType(Pdt.GetValue("PurchaseDocument_AccountContact_ID"), Int64)
                Dim nCurrencyId As Int64 = CType(Pdt.GetValue("PurchaseDocument_Currency_ID"), Int64)
                Dim nProjectId As Int64 = CType(Pdt.GetValue("PurchaseDocument_Project_ID"), Int64)
                Dim nBankAccountId As Int64 = CType(Pdt.GetValue("PurchaseDocument_BankAccount_ID"), Int64)
                Dim nFinancialAccountId As Int64 = CType(Pdt.GetValue("PurchaseDocument_FinancialAccount_ID"), Int64)
                Dim nRelationGuid As String = CType(Pdt.GetValue("PurchaseDocument_RelationGuid"), String)
                Dim nDebtorRelationGuid As String = CType(Pdt.GetValue("PurchaseDocument_DebtorRelationGuid"), String)
                Dim nAmount As Decimal = CDec(Pdt.GetValue("PurchaseDocument_AmountTotal"))

                ' Personnel, date and rate are not copied: the refund gets the current user,
                ' today's date and the current exchange rate for the source's currency and
                ' company.
                Dim nPersonnelId As Int64 = OblaTec.BW2Browser.Portal.CurrentInstance.User.ID
                Dim nDocumentDate As DateTime = DateTime.Today
                Dim nCurrencyRate As Decimal = Nortavex.Business.CurrencyCalculatorFactory.Instance.GetExchangeRate(nCurrencyId, nCompanyId)

                ' Arguments follow CreateRefund's parameter order, where the rate comes after the
                ' currency and ahead of the project.
                Return CreateRefund(
                     nCompanyId, nCompanySiteId, nAccountId, nAccountContactId, nCurrencyId,
                     nCurrencyRate, nProjectId, nBankAccountId, nFinancialAccountId, nRelationGuid, nDebtorRelationGuid,
                     nAmount, nPersonnelId, nDocumentDate, sender)

            Catch ex As Exception
                OblaTec.BW2Browser.Portal.CurrentInstance.Trace.Log(ex, sender)
            End Try

            Return Nothing
        End Function


#End Region

    End Class
End Namespace
