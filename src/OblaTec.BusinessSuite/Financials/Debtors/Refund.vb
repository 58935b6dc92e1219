' Debtor refund, built on Payment with its own auto-number filter. It keeps the remittance status
' and the charging rule in step with the chosen payment method. On save it rejects QR payment
' details and unsuitable currencies, and checks the SEPA country code. It locks the payment
' details once the refund is in a payment order or complete. Editing, closing and ordinary
' deletion are asserted against payment order inclusion. Shared factories build an unsaved refund
' from values or from an existing sales document.
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business.Finance.Banking
Imports Nortavex.Business.Finance.PaymentOrders
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Erp

Namespace Financials.Debtors
    Public Class Refund
        Inherits Payment

        Protected Overrides Sub SetAutoNumberFilter()
            MyBase.SetAutoNumberFilter()
            ' Set after the base call, so this refund-specific filter is the value that remains.
            Properties.Item("Runtime_AutoNumberFilter").ManagedValue = "SalesDocument_Number_Refund"
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                Case "SalesDocument_AccountPaymentDetail_ID"
                    ' The object type of the chosen payment detail is compared with the QR and
                    ' bank-account constants.
                    Dim accountpaymentDetails As Long = Portal.GetItemBOID(sender.ValueAsInt64)
                    If accountpaymentDetails = Constants.Finance.Objects.PaymentDetailQR.Id Then
                        ' This only informs the user. The QR choice itself is rejected in
                        ' OnBeforeSave.
                        ShowInformation(Of IInteractive)("PaymentDraftPaymentMethodQRProhibited")
                    End If
                    ' An empty detail, or one outside the bank-account payment methods, clears the
                    ' remittance status and the charging rule.
                    If sender.IsEmpty OrElse Not Constants.Finance.Groups.PaymentMethodsBankAccount.IsMember(
                        accountpaymentDetails) Then
                        Properties.Item("SalesDocument_Remittance_Status_Dimension_ID").ManagedValue = Nothing
                        Properties.Item("SalesDocument_PaymentChargingRule_Dimension_ID").Value = Nothing
                    Else
                        ' A bank-account method starts at remittance status not paid. The charging
                        ' rule is then reset from the detail's account number (Item1) and stored
                        ' rule (Item2).
                        Properties.Item("SalesDocument_Remittance_Status_Dimension_ID").ManagedValue = Constants.Sales.Dimensions.RemittanceStatusNotPaid.Id
                        Dim paymentDetailsInfo = GetAccountPaymentDetailsInfo()
                        AccountPaymentDetailsUtils.ResetChargingRule(
                                AccountPaymentDetailsUtils.GetChargingRulePropertyState(Portal, BankAccountId, accountpaymentDetails, paymentDetailsInfo.Item1), Properties.Item("SalesDocument_PaymentChargingRule_Dimension_ID"), paymentDetailsInfo.Item2)
                    End If
            End Select
        End Sub
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            ' The currency check runs only while the refund is editable. It throws whatever Cancel
            ' says.
            If Not Me.ReadOnly AndAlso Not CurrencyFitsPaymentMethod() Then
                Throw New BW2CancelledException("InvalidCurrencyForPaymentMethod", Nothing)
            End If
            ' Once the base has cancelled, the QR and SEPA checks are skipped.
            If Cancel Then Return
            Dim boId = Portal.GetItemBOID(CLng(Properties.Item("SalesDocument_AccountPaymentDetail_ID").Value))
            If boId = Constants.Finance.Objects.PaymentDetailQR.Id Then
                Cancel = True
                Throw New BW2CancelledException("PaymentDraftPaymentMethodQRProhibited", Nothing)
            End If
            ' For SEPA details, the account number from GetAccountPaymentDetailsInfo is checked
            ' against the company site.
            If boId = Constants.Finance.Objects.PaymentDetailSepa.Id Then
                Dim accountNumber As String = CStr(Portal.GetSQLValue(
                    "SELECT AccountPaymentDetail_AccountNumber FROM terpAccountsPaymentDetails WHERE AccountPaymentDetail_ID = " &
                    CLng(Properties.Item("SalesDocument_AccountPaymentDetail_ID").Value)))
                Dim paymentDetailsInfo = GetAccountPaymentDetailsInfo()
                AccountPaymentDetailsUtils.AssertSepaCountryCode(Portal, paymentDetailsInfo.Item1,
                                                                 CompanySiteId)
            End If
        End Sub

        ''' <summary>
        ''' Returns the account number and charging rule ID of the current payment detail. Unless
        ''' exactly one row matches, for example when the detail ID is 0, it returns a default pair
        ''' with a zero rule.
        ''' </summary>
        Private Function GetAccountPaymentDetailsInfo() As ValueTuple(Of String, Long)
            Dim prpInfoTable = GetTable("SELECT AccountPaymentDetail_AccountNumber, AccountPaymentDetail_PaymentChargingRule_Dimension_ID FROM terpAccountsPaymentDetails WHERE AccountPaymentDetail_ID = " & Properties.Item("SalesDocument_AccountPaymentDetail_ID").ValueAsInt64)
            If prpInfoTable.RowCount <> 1 Then
                Return New ValueTuple(Of String, Long)(String.Empty, 0)
            Else
                Return New ValueTuple(Of String, Long)(prpInfoTable.GetValueAsString(0, "AccountPaymentDetail_AccountNumber"), prpInfoTable.GetValueAsInt64(0, "AccountPaymentDetail_PaymentChargingRule_Dimension_ID"))
            End If
        End Function

        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            ' The payment detail is locked exactly when the remittance status is in payment order
            ' or complete. Not paid, for example, leaves it editable.
            Properties.Item("SalesDocument_AccountPaymentDetail_ID").ReadOnly =
                Properties.Item("SalesDocument_Remittance_Status_Dimension_ID").ValueAsInt64 =
                Constants.Sales.Dimensions.RemittanceStatusInPaymentOrder.Id OrElse
                Properties.Item("SalesDocument_Remittance_Status_Dimension_ID").ValueAsInt64 =
                Constants.Sales.Dimensions.RemittanceStatusComplete.Id
        End Sub


        ''' <summary>
        ''' Creates a refund item of a fixed object type and fills its properties, without saving
        ''' it. Any exception is logged against sender, and Nothing is returned.
        ''' </summary>
        Public Shared Function CreateRefund(CompanyId As Long, CompanySiteId As Long, AccountId As Long,
                                            AccountContactId As Long, CurrencyId As Long, CurrencyRate As Decimal,
                                            ProjectId As Long, BankAccountId As Long, FinancialAccountId As Long,
                                            RelationGuid As String, DebtorRelationGuid As String,
                                            Amount As Decimal, PersonnelId As Long, DocumentDate As Date,
                                            sender As BusinessItem) As BusinessItem
            Try
                Dim newRefund As BusinessItem = Portal.CurrentInstance.CreateItem("1edebacb-73c6-496c-9005-ac9ab9ac79f6")
                newRefund.Properties.Item("SalesDocument_Company_ID").Value = CompanyId
                newRefund.Properties.Item("SalesDocument_CompanySite_ID").Value = CompanySiteId
                newRefund.Properties.Item("SalesDocument_Account_ID").Value = AccountId
                newRefund.Properties.Item("SalesDocument_AccountContact_ID").Value = AccountContactId
                newRefund.Properties.Item("SalesDocument_Currency_ID").Value = CurrencyId
                newRefund.Properties.Item("SalesDocument_CurrencyRate").Value = CurrencyRate
                newRefund.Properties.Item("SalesDocument_Project_ID").Value = ProjectId
                newRefund.Properties.Item("SalesDocument_BankAccount_ID").Value = BankAccountId
                newRefund.Properties.Item("SalesDocument_FinancialAccount_ID").Value = FinancialAccountId
                newRefund.Properties.Item("SalesDocument_RelationGuid").Value = RelationGuid
                newRefund.Properties.Item("SalesDocument_DebtorRelationGuid").Value = DebtorRelationGuid
                newRefund.Properties.Item("SalesDocument_AmountTotal").ManagedValue = Amount
                newRefund.Properties.Item("SalesDocument_Personnel_ID").Value = PersonnelId
                newRefund.Properties.Item("SalesDocument_Date").Value = DocumentDate
                Return newRefund
            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log(ex, sender)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies company, site, account, contact, currency, project, bank and financial accounts,
        ''' relation GUIDs and total from one sales document. The personnel is the current user and
        ''' the date is today. An ID of 0 or a row count other than one returns Nothing.
        ''' </summary>
        Public Shared Function CreateRefundFromSalesDocument(DocumentID As Long, sender As BusinessItem) As BusinessItem
            Try
                If DocumentID = 0 Then Return Nothing
                Dim dr As Table = Portal.CurrentInstance.GetTable(
                    "SELECT * FROM terpSalesDocuments WHERE SalesDocument_ID=" & DocumentID)
                If dr.RowCount <> 1 Then Return Nothing
                Dim documentStatus = dr.GetValueAsInt64(0, "SalesDocument_Edit_Status_Dimension_ID")
                ' A closed or deleted source throws. The exception is caught below and logged, so
                ' the caller also gets Nothing in that case.
                If (documentStatus = Constants.Sales.Dimensions.EditStatusClosed.Id) OrElse
                   (documentStatus = Constants.Sales.Dimensions.EditStatusDeleted.Id) Then _
                    Throw New LocalizableException("NewDocumentWrongStatus",
                                                   "Can not create new document from the document in this status.")

                Dim _CompanyId As Long = dr.GetValue("SalesDocument_Company_ID")
                Dim _CompanySiteId As Long = dr.GetValue("SalesDocument_CompanySite_ID")
                Dim _AccountId As Long = dr.GetValue("SalesDocument_Account_ID")
                Dim _AccountContactId As Long = dr.GetValue("SalesDocument_AccountContact_ID")
                Dim _CurrencyId As Long = dr.GetValue("SalesDocument_Currency_ID")
                Dim _ProjectId As Long = dr.GetValue("SalesDocument_Project_ID")
                Dim _BankAccountId As Long = dr.GetValue("SalesDocument_BankAccount_ID")
                Dim _FinancialAccountId As Long = dr.GetValue("SalesDocument_FinancialAccount_ID")
                Dim _RelationGuid As String = dr.GetValue("SalesDocument_RelationGuid")
                Dim _DebtorRelationGuid As String = dr.GetValue("SalesDocument_DebtorRelationGuid")
                Dim _Amount As Decimal = dr.GetValue("SalesDocument_AmountTotal")
                Dim _PersonnelId As Long = Portal.CurrentInstance.User.ID
                Dim _DocumentDate As Date = Date.Today
                ' The exchange rate is looked up now for the currency and company, not copied from
                ' the source document.
                Dim _CurrencyRate As Decimal = ContainerFactory _
                    .GetItem(Of ICurrencyCalculator)() _
                    .GetExchangeRate(_CurrencyId, _CompanyId)
                Return CreateRefund(_CompanyId, _CompanySiteId, _AccountId, _AccountContactId, _CurrencyId, _CurrencyRate,
                                    _ProjectId, _BankAccountId, _FinancialAccountId, _RelationGuid,
                                    _DebtorRelationGuid, _Amount, _PersonnelId, _DocumentDate, sender)

            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log(ex, sender)
            End Try
            Return Nothing
        End Function

        Protected Overrides Sub OnBeforeSetEditableStatus()
            MyBase.OnBeforeSetEditableStatus()
            ' Making the refund editable asserts that it is not in a payment order.
            ' SetEditStatusInProcess relies on this throw to stop before any change.
            PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(Portal, "Sales", ID, True)
        End Sub

        Protected Overrides Sub OnBeforeSetClosedStatus()
            MyBase.OnBeforeSetClosedStatus()
            ' Closing uses the same check with an extra False argument, unlike the editable and
            ' delete paths.
            PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(Portal, "Sales", ID, True, False)
        End Sub

        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As OblaTec.BW2Browser.Infos.BusinessObjectInfo,
                                       DeleteInfo As DeleteInfo)
            ' Unchecked, hard and forced deletes of this item skip the payment order check.
            If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso
                Not DeleteInfo.IsForceDelete(ItemID) Then
                PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(DeleteInfo.Portal, "Sales", ItemID, True)
            End If
            ' The base delete handling runs in every case after the optional check.
            ReflectionInfo.InvokeBaseClass()
        End Sub

        ''' <summary>
        ''' Refunds can always be linked to a financial statement.
        ''' </summary>
        Protected Overrides Function CanBeLinkedToFinancialStatement() As Boolean
            Return True
        End Function

    End Class
End Namespace
