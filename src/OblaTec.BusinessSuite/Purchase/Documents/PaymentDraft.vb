' A purchase payment draft that guards its payment method and its link to payment orders. Deleting
' or closing a draft that is included in a payment order is stopped through
' PaymentOrderRelationUtils; unchecked, hard and forced deletes skip this check. Changing the
' account payment detail warns about QR details and sets the invoice status and payment charging
' rule from the chosen detail. Saving checks that the currency fits the payment method, rejects QR
' details, and checks the SEPA country code for SEPA details.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports Nortavex.Business.Finance.PaymentOrders
Imports NortaVex.Business.Erp
Imports Nortavex.Business.Finance

Namespace Purchase.Documents
    Public Class PaymentDraft
        Inherits Payment

        Public Sub New()
            MyBase.New()
        End Sub

#Region " Delete Events "

        ''' <summary>
        ''' This shared handler receives the item ID rather than an instance. The payment order
        ''' check is skipped for unchecked, hard or forced deletes.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
            If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso Not DeleteInfo.IsForceDelete(ItemID) Then
                PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(DeleteInfo.Portal, "Purchase", ItemID, True, False)
            End If
        End Sub

#End Region

#Region "Overrides"
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            Select Case sender.Name
                Case "PurchaseDocument_AccountPaymentDetail_ID"
                    ' The business object ID of the chosen detail tells which kind of payment
                    ' detail it is, such as QR, SEPA or a bank account method.
                    Dim paymentDetailBoId As Long = Portal.GetItemBOID(sender.ValueAsInt64)
                    If (paymentDetailBoId = Constants.Finance.Objects.PaymentDetailQR.Id) Then
                        ' At this point a QR detail only triggers a message. The save in
                        ' OnBeforeSave is where it is refused.
                        ShowInformation(Of IInteractive)("PaymentDraftPaymentMethodQRProhibited", "Prime", False, Nothing)
                    End If
                    ' An empty detail, or one outside the bank account payment methods, clears
                    ' both the invoice status and the charging rule.
                    If sender.IsEmpty OrElse Not Constants.Finance.Groups.PaymentMethodsBankAccount.IsMember(paymentDetailBoId) Then
                        Properties("PurchaseDocument_Invoice_Status_Dimension_ID").ManagedValue = Nothing
                        Properties("PurchaseDocument_PaymentChargingRule_Dimension_ID").Value = Nothing
                    Else
                        Properties("PurchaseDocument_Invoice_Status_Dimension_ID").ManagedValue = Constants.Purchase.Dimensions.InvoiceStatusNotPaid.Id
                        ' Row 0 of this lookup supplies the account number and the detail's stored
                        ' charging rule. ResetChargingRule then applies that rule according to the
                        ' state computed from the bank account, the detail type and the account
                        ' number.
                        Dim tableAccountPaymentDetail As Table = GetTable("SELECT AccountPaymentDetail_PaymentChargingRule_Dimension_ID, AccountPaymentDetail_AccountNumber FROM terpAccountsPaymentDetails WHERE AccountPaymentDetail_ID=" & sender.ValueAsInt64)
                        Dim paymentChargingRulePropertyState As ChargingRulePropertyValueState = AccountPaymentDetailsUtils.GetChargingRulePropertyState(Me.Portal, BankAccountId, paymentDetailBoId, tableAccountPaymentDetail.GetValueAsString(0, "AccountPaymentDetail_AccountNumber"))
                        AccountPaymentDetailsUtils.ResetChargingRule(paymentChargingRulePropertyState, Properties("PurchaseDocument_PaymentChargingRule_Dimension_ID"), tableAccountPaymentDetail.GetValueAsInt64(0, "AccountPaymentDetail_PaymentChargingRule_Dimension_ID"))
                    End If
            End Select
        End Sub
        Protected Overrides Sub OnBeforeSetStatusClosed()
            MyBase.OnBeforeSetStatusClosed()
            ' Closing is refused under the same payment order check used for deletion.
            PaymentOrderRelationUtils.AssertNotIncludedInPaymentOrder(Portal, "Purchase", ID, True, False)
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            ' The currency check runs only for editable documents. It aborts the save with an
            ' exception rather than through Cancel.
            If Not [ReadOnly] Then
                If Not CurrencyFitsPaymentMethod() Then
                    Throw New BW2CancelledException("InvalidCurrencyForPaymentMethod", Nothing)
                End If
            End If
            ' If the base class already set Cancel, the payment detail checks do not run.
            If Not Cancel Then
                Dim paymentDetailBoId As Long = Portal.GetItemBOID(CType(Properties("PurchaseDocument_AccountPaymentDetail_ID").Value, Long))
                If (paymentDetailBoId = Constants.Finance.Objects.PaymentDetailQR.Id) Then
                    ' A QR detail both sets Cancel and throws, so the save stops here.
                    Cancel = True
                    Throw New BW2CancelledException("PaymentDraftPaymentMethodQRProhibited", Nothing)
                ElseIf (paymentDetailBoId = Constants.Finance.Objects.PaymentDetailSepa.Id) Then
                    ' check SEPA rules (nzv exception)
                    Dim AccountNumber As String = Me.Portal.GetSQLValue("SELECT AccountPaymentDetail_AccountNumber FROM terpAccountsPaymentDetails WHERE AccountPaymentDetail_ID = " & CType(Properties("PurchaseDocument_AccountPaymentDetail_ID").Value, Long))
                    ' For SEPA details, the account number is looked up and its country code is
                    ' checked against the document's company site.
                    AccountPaymentDetailsUtils.AssertSepaCountryCode(Me.Portal, AccountNumber, CompanySiteId)
                End If
            End If
        End Sub

#End Region

    End Class
End Namespace
