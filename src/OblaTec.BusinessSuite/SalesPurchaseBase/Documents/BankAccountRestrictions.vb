' Decides whether documents of a given business object type may only be created from an imported
' account statement for a bank account. The three import flags of the bank account are read from
' the portal cache. Each set flag adds its own group of document types, and the groups are
' combined with OR, so a type qualifies if any set flag covers it.
Namespace SalesPurchaseBase.Documents

    Public MustInherit Class BankAccountRestrictions

        Public Shared Function AllowCreatingFromAccountStatementOnly(portal As BW2Browser.Portal, itemBoid As Long, bankAccountId As Long) As Boolean
            ' A zero ID is rejected, because no bank account could supply the flags.
            If bankAccountId = 0 Then
                Throw New ArgumentException("bankAccountId")
            End If

            Dim importCreditTransactions As Boolean = False
            Dim importDebitTransactions As Boolean = False
            Dim importAccountStatement As Boolean = False

            ' If any of the three flags is missing from the cache, the method throws instead of
            ' guessing a default.
            If Not portal.Cache.TryGetItemBoolean(bankAccountId, "[{BankAccount_ImportStatementCreditTransactions}]", importCreditTransactions) Or
                Not portal.Cache.TryGetItemBoolean(bankAccountId, "[{BankAccount_ImportStatementDebitTransactions}]", importDebitTransactions) Or
                Not portal.Cache.TryGetItemBoolean(bankAccountId, "[{BankAccount_ImportAccountStatements}]", importAccountStatement) Then

                Throw New InvalidOperationException($"Cannot retrieve import flag values from cache for bank account {bankAccountId}")
            End If

            Dim isCreateFromAccountStatementOnly As Boolean = False

            ' With only the credit flag set, a sales payment returns True and a purchase payment
            ' returns False.
            If importCreditTransactions Then
                'Payment is a credit transaction
                isCreateFromAccountStatementOnly = (itemBoid = Nortavex.Business.Constants.Sales.Objects.Payment.Id)
            End If

            If importDebitTransactions Then
                'Refund, Payment, PaymentOrder, SalesPaymentOrder are debit transactions
                isCreateFromAccountStatementOnly = isCreateFromAccountStatementOnly OrElse
                                                   itemBoid = Nortavex.Business.Constants.Purchase.Objects.Payment.Id OrElse
                                                   itemBoid = Nortavex.Business.Constants.Purchase.Objects.PaymentOrder.Id OrElse
                                                   itemBoid = Nortavex.Business.Constants.Sales.Objects.PaymentOrder.Id
            End If

            ' The statement flag covers sales payments, purchase refunds and both kinds of payment
            ' order, so with only this flag a purchase payment still returns False.
            If importAccountStatement Then
                isCreateFromAccountStatementOnly = isCreateFromAccountStatementOnly OrElse
                                                   itemBoid = Nortavex.Business.Constants.Sales.Objects.Payment.Id OrElse
                                                   itemBoid = Nortavex.Business.Constants.Purchase.Objects.Refund.Id OrElse
                                                   itemBoid = Nortavex.Business.Constants.Sales.Objects.Payment.Id OrElse
                                                   itemBoid = Nortavex.Business.Constants.Purchase.Objects.PaymentOrder.Id OrElse
                                                   itemBoid = Nortavex.Business.Constants.Sales.Objects.PaymentOrder.Id
            End If

            Return isCreateFromAccountStatementOnly
        End Function
    End Class
End Namespace
