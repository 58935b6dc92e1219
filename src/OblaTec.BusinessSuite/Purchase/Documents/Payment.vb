' Purchase payment document built on the creditor document base. New payments get the user's
' current company and site when permitted, and entered totals are rounded to accounting precision.
' It controls which fields are locked and offers actions to release or reopen the payment. A
' shared factory builds a new payment from an existing purchase document row. Reopening and
' checked deletion both call PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder first.
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex
Imports Nortavex.Business.Constants
Imports Nortavex.Diagnostics.Extensions.TraceSourceExtensions
Imports Nortavex.Business.Finance.Clearing
Imports Nortavex.Business.Finance.PaymentOrders

Namespace Purchase.Documents
Public Class Payment
    Inherits Financials.Creditors.CreditorDocumentBase
    ''' <summary>
    ''' Shared by all instances; CreatePaymentFromPurchaseDocument logs its failures here before
    ''' rethrowing.
    ''' </summary>
    Shared ts As New TraceSource("Business.Financials.Payments")

    Protected Overrides Sub SetDefaultValues()
        MyBase.SetDefaultValues()
        ' Only applies when the company selector cache is enabled. Company and site are set
        ' independently, each only if the user has permission for it under this prefix.
        If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
            Dim csc = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
            Dim comp = csc.CurrentUserCompany
            Dim sit = csc.CurrentUserCompanySite
            If csc.DoesUserHaveCompanyPermission(comp, Prefix) Then
                Properties(Prefix + "Document_Company_ID").Value = comp
            End If
            If csc.DoesUserHaveCompanySitePermission(sit, Prefix) Then
                Properties(Prefix + "Document_CompanySite_ID").Value = sit
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        Select Case sender.Name

            ' Non-zero totals are rounded for the document currency, or for the base currency when
            ' no currency is set. NewValue is replaced only when rounding reports a non-zero
            ' difference; a total of 0 is never touched.
            Case "PurchaseDocument_AmountTotal"

                Dim newAmount = CType(NewValue, Decimal)

                If newAmount <> 0 Then

                    Dim currencyIdValue = CurrencyId

                    If currencyIdValue = 0 Then
                        currencyIdValue = ContainerFactory.GetItem(Of Nortavex.Business.ICurrencyCalculator)().BaseCurrency.Id
                    End If

                    Dim difference As Nortavex.Business.RoundedAmount = ContainerFactory.GetItem(Of Nortavex.Business.ICurrencyCalculator)().RoundAccountingAmount(newAmount, currencyIdValue)

                    If difference.Difference <> 0 Then
                        NewValue = difference.Value
                    End If

                End If

        End Select
    End Sub

    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()

        ' Most fields follow the form's read-only state. Account and site stay editable while
        ' empty, so a missing value can still be entered.
        Dim ro As Boolean = [ReadOnly]

        Properties("PurchaseDocument_Language_Dimension_ID").ReadOnly = ro
        Properties("PurchaseDocument_Account_ID").ReadOnly = ro AndAlso Not Properties(Prefix + "Document_Account_ID").IsEmpty
        Properties("PurchaseDocument_CompanySite_ID").ReadOnly = ro AndAlso Not Properties(Prefix + "Document_CompanySite_ID").IsEmpty

        Properties("PurchaseDocument_Taxcode_ID").ReadOnly = ro

        Properties("PurchaseDocument_Currency_ID").ReadOnly = ro
        ' The currency rate is also locked whenever the document currency equals the CC currency,
        ' even on an editable form.
        Properties("PurchaseDocument_Input_CurrencyRate").ReadOnly = ro OrElse Properties("PurchaseDocument_CC_Currency_ID").ValueAsInt64 = Properties("PurchaseDocument_Currency_ID").ValueAsInt64
        Properties("PurchaseDocument_PrizeGroup_Dimension_ID").ReadOnly = ro
        Properties("PurchaseDocument_Discount").ReadOnly = ro

        Properties("PurchaseDocument_Project_ID").ReadOnly = ro
    End Sub

    <CallableAction()>
    Public Sub ChangeAddress()
        ' Lets the user browse for another account, with the current one filtered out. A result of
        ' 0 leaves the account unchanged.
        Dim accountProperty As BusinessProperty = Properties("PurchaseDocument_Account_ID")
        Dim addressID = Browse("995837f1-b13f-4010-aef1-85d6b56b8797", Filter:="Account_ID <>" & accountProperty.ValueAsInt64)
        If addressID <> 0 Then
            accountProperty.ManagedValue = addressID
        End If
    End Sub

    <CallableAction()>
    Public Sub SetEditStatusReleased()
        ' Sets both the edit status and the status to Released, then saves before refreshing the
        ' read-only state.
        Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Released
        Properties(Prefix + "Document_Status_Dimension_ID").ManagedValue = DocumentBase.DocumentStatus.ID.Released
        Save()
        SetReadOnly()
    End Sub

    <CallableAction()>
    Public Sub SetEditStatusInProcess()
        ' The payment-order check runs before anything changes. Only the edit status is reset to
        ' Editing; the status dimension keeps its value.
        OnBeforeSetEditableStatus()
        [ReadOnly] = False
        Properties(Prefix + "Document_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
        Save()
        SetReadOnly()
    End Sub

    ''' <summary>
    ''' Returns Nothing for ID 0 or when no single row matches, and throws LocalizableException for
    ''' closed or deleted source documents. Identity, account, currency, project, bank and relation
    ''' fields and the total are copied from the row. The current user, today's date and the
    ''' exchange rate for the currency and company are then set. Any exception is traced and
    ''' rethrown.
    ''' </summary>
    Public Shared Function CreatePaymentFromPurchaseDocument(ByVal portal As Portal, ByVal documentId As Int64) As BusinessItem
        Try
            If documentId = 0 Then
                Return Nothing
            End If
            Dim purchaseDocTable As Table = portal.GetTable( _
                "SELECT * FROM terpPurchaseDocuments WHERE PurchaseDocument_ID=" & documentId)

            If (purchaseDocTable.RowCount <> 1) Then
                Return Nothing
            End If

            Dim editStatus As Int64 = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_Edit_Status_Dimension_ID")
            If editStatus = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusClosed.Id OrElse editStatus = Nortavex.Business.Constants.Purchase.Dimensions.EditStatusDeleted.Id Then
                Throw New LocalizableException("NewDocumentWrongStatus", "Can not create new document from the document in this status.")
            End If
            Dim companyId As Int64 = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_Company_ID")
            Dim paymentCurrencyId As Int64 = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_Currency_ID")
            Dim bankAccountId As Int64 = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_BankAccount_ID")
            Dim date1 As Date = Date.Today

            Dim rate = ContainerFactory.GetItem(Of Nortavex.Business.ICurrencyCalculator)().GetExchangeRate(paymentCurrencyId, companyId)

            ' A bank account that only allows creating payments from account statements is not
            ' carried over; the payment gets 0 instead.
            If bankAccountId <> 0 AndAlso SalesPurchaseBase.Documents.BankAccountRestrictions.AllowCreatingFromAccountStatementOnly(portal, Nortavex.Business.Constants.Purchase.Objects.Payment.Id, bankAccountId) Then
                bankAccountId = 0
            End If

            Dim doc As BusinessItem = portal.CreateItem(Nortavex.Business.Constants.Purchase.Objects.Payment.Guid, True)
            doc.Properties("PurchaseDocument_Company_ID").Value = companyId
            doc.Properties("PurchaseDocument_CompanySite_ID").Value = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_CompanySite_ID")
            doc.Properties("PurchaseDocument_Account_ID").Value = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_Account_ID")
            doc.Properties("PurchaseDocument_AccountContact_ID").Value = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_AccountContact_ID")
            doc.Properties("PurchaseDocument_Currency_ID").Value = paymentCurrencyId
            doc.Properties("PurchaseDocument_Project_ID").Value = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_Project_ID")
            doc.Properties("PurchaseDocument_BankAccount_ID").Value = bankAccountId
            doc.Properties("PurchaseDocument_FinancialAccount_ID").Value = purchaseDocTable.GetValueAsInt64(0, "PurchaseDocument_FinancialAccount_ID")
            doc.Properties("PurchaseDocument_RelationGuid").Value = purchaseDocTable.GetValueAsString(0, "PurchaseDocument_RelationGuid")
            doc.Properties("PurchaseDocument_DebtorRelationGuid").Value = purchaseDocTable.GetValueAsString(0, "PurchaseDocument_DebtorRelationGuid")
            doc.Properties("PurchaseDocument_AmountTotal").ManagedValue = purchaseDocTable.GetValueAsDecimal(0, "PurchaseDocument_AmountTotal")
            doc.Properties("PurchaseDocument_Personnel_ID").Value = portal.User.ID
            doc.Properties("PurchaseDocument_Date").Value = date1
            doc.Properties("PurchaseDocument_Input_CurrencyRate").Value = rate
            Return doc

        Catch ex As Exception
            ts.Error1(ex, "Failed to create purchase payment order")
            Throw
        End Try
    End Function

    Protected Overrides Sub OnBeforeSetEditableStatus()
        MyBase.OnBeforeSetEditableStatus()
        ' Runs after the base check and stops reopening while the payment is part of a payment
        ' order.
        PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(Portal, "Purchase", ID, True, True)
    End Sub

    Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo, ByVal DeleteInfo As OblaTec.BW2Browser.DeleteInfo)
        ' Unchecked, hard and forced deletions skip the payment-order check. The base deletion
        ' handler is invoked in every case.
        If (Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso Not DeleteInfo.IsForceDelete(ItemID)) Then
            PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(DeleteInfo.Portal, "Purchase", ItemID, True, True)
        End If
        ReflectionInfo.InvokeBaseClass()
    End Sub

    Protected Overrides Function GetBankAccountUserValidationRuleSql() As String
        ' Keeps the base bank account filter and also requires accounts that import neither debit
        ' transactions nor account statements.
        Return "(" & MyBase.GetBankAccountUserValidationRuleSql & ") AND BankAccount_ImportStatementDebitTransactions = 0 AND BankAccount_ImportAccountStatements = 0"
    End Function

    Protected Overrides Function CanBeLinkedToFinancialStatement() As Boolean
        Return True
    End Function
End Class
End Namespace
