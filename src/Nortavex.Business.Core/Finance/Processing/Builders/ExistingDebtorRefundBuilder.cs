/*
 * Processes an outgoing (debit) bank transaction, or a payment order item, that matches an
 * existing debtor refund. Build yields a first batch that links the refund and, when an order item
 * exists, completes it. Without an order item it then yields an optional exchange-rate batch.
 * Finally it yields an optional batch that clears the refund against related open debtor
 * documents.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System.Collections.Generic;
    using CashManagement;
    using Commands;
    using Structures;
    using Utils;

    public class ExistingDebtorRefundBuilder : BuilderBase, IClearingBuilder, IProcessingBuilder
    {
        public DebtorRefund DebtorRefund { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        private PaymentOrderItem PaymentOrderItem { get; }

        public ExistingDebtorRefundBuilder(
            IDataLoader loader,
            IBankTransaction bankTransaction,
            DebtorRefund debtorRefund)
            : base(loader, bankTransaction)
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            debtorRefund.AssertBankTransactionPropertiesEqualDocumentProperties(bankTransaction);
            this.DebtorRefund = debtorRefund;
            // The order item is looked up by refund id, number and processing date and may be
            // null. Build branches on that null.
            this.PaymentOrderItem = loader.FindRelatedDebtorPaymentOrderItemData(this.DebtorRefund.DocumentId, this.DebtorRefund.DocumentNumber, BankTransactionDateHelper.GetDateForProcessing(bankTransaction));
            this.DocumentsForClearing = new ClearingDocumentCollection(this.DebtorRefund, this.Loader.FindRelatedDebtorOpenDocuments(this.DebtorRefund));
        }

        public ExistingDebtorRefundBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem, DebtorRefund debtorRefund)
            : base(loader, new BankTransaction(paymentOrderItem))
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            debtorRefund.AssertBankTransactionPropertiesEqualDocumentProperties(this.BankTransaction);
            this.PaymentOrderItem = paymentOrderItem;
            this.DebtorRefund = debtorRefund;
            this.DocumentsForClearing = new ClearingDocumentCollection(this.DebtorRefund, this.Loader.FindRelatedDebtorOpenDocuments(this.DebtorRefund));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();

            commands.AddCommands(this.CreateLinkFinancialStatementItemToDebtorDocumentCommands(this.BankTransaction.FinancialStatementItemId, this.DebtorRefund));

            // Completion commands share the first batch with the link commands.
            if (this.PaymentOrderItem != null)
            {
                var paymentOrderItemBuilder = new CompletePaymentOrderItemBuilder(this.Loader, this.PaymentOrderItem, this.DebtorRefund, this.BankTransaction);
                commands.AddCommands(paymentOrderItemBuilder.BuildDebtorRefund());
            }

            yield return commands;

            // The rate update applies only when no payment order item exists.
            if (this.PaymentOrderItem == null)
            {
                var rateBuilder = new UpdateDebtorDocumentExchangeRateBuilder(this.Loader, this.BankTransaction, this.DebtorRefund);
                commands = rateBuilder.Build();
                if (commands != null)
                {
                    yield return commands;
                }
            }

            commands = new ClearDebtorDocumentBuilder(this.BankTransaction, this.DocumentsForClearing).Build();

            if (commands != null)
            {
                yield return commands;
            }
        }

        /// <summary>
        /// The result is true only when the document is open and not closed, is in a foreign
        /// currency, and the transaction currency differs from the bank account currency, unless
        /// the rates match and the bank account uses the company currency. For example, a USD
        /// document in a EUR company, paid in USD from a EUR account at a rate different from the
        /// document's rate, returns true.
        /// </summary>
        private bool DocumentRateShouldBeUpdated(DocumentData document, IBankTransaction bankTransaction)
        {
            if (document.IsCleared || document.DocumentStatus == DocumentEditStatus.Closed)
            {
                return false;
            }

            if (document.CompanyCurrencyId == document.CurrencyId)
            {
                return false;
            }

            if (bankTransaction.BankAccount.CurrencyId == bankTransaction.TransactionCurrencyId)
            {
                return false;
            }

            // The same rate with the bank account already in the company currency means there is
            // nothing to update.
            if (bankTransaction.ExchangeRate == document.CurrencyRate && bankTransaction.BankAccount.CurrencyId == document.CompanyCurrencyId)
            {
                return false;
            }

            return true;
        }
    }
}
