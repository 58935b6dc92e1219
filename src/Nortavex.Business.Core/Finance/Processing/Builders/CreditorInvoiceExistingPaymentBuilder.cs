/*
 * Matches an outgoing (debit) bank transaction, or a payment order item, to an existing creditor
 * payment for a given creditor invoice. It then builds commands to link the statement item,
 * complete a payment order item or update rates, and clear the invoice. The TryCreate factories
 * pick the one related payment whose amount and currency equal the source's, and return null when
 * none or several match. The constructors re-check currency, amount, account, bank account and
 * cleared state, then collect the documents for clearing. Build yields up to three batches in a
 * fixed order.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using CashManagement;
    using Commands;
    using Structures;
    using Utils;

    public class CreditorInvoiceExistingPaymentBuilder : BuilderBase, IClearingBuilder, IProcessingBuilder
    {
        public CreditorPayment Payment { get; }

        public CreditorInvoice Invoice { get; }

        public PaymentOrderItem PaymentOrderItem { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        /// <summary>
        /// Only related payments with exactly the transaction's amount and currency are kept. An
        /// ambiguous result is treated like no result, so the caller never receives a guessed
        /// payment.
        /// </summary>
        public static CreditorInvoiceExistingPaymentBuilder TryCreate(IDataLoader loader, IBankTransaction bankTransaction, CreditorInvoice invoice)
        {
            var matchingPayments = loader.FindRelatedCreditorPayments(invoice)
                .Where(x => x.Amount == bankTransaction.Amount && x.CurrencyId == bankTransaction.TransactionCurrencyId)
                .ToList();

            if (!matchingPayments.Any())
            {
                return null;
            }

            // For example, two related payments of 100.00 in the transaction's currency give null,
            // just as zero matches do.
            if (matchingPayments.Count() > 1)
            {
                return null;
            }

            return new CreditorInvoiceExistingPaymentBuilder(loader, bankTransaction, invoice, matchingPayments.First());
        }

        /// <summary>
        /// This uses the same selection as the bank transaction overload, but compares against the
        /// payment order item's amount and currency.
        /// </summary>
        public static CreditorInvoiceExistingPaymentBuilder TryCreate(IDataLoader loader, PaymentOrderItem paymentOrderItem, CreditorInvoice invoice)
        {
            var matchingPayments = loader.FindRelatedCreditorPayments(invoice)
                .Where(x => x.Amount == paymentOrderItem.Amount && x.CurrencyId == paymentOrderItem.CurrencyId)
                .ToList();

            if (!matchingPayments.Any())
            {
                return null;
            }

            if (matchingPayments.Count() > 1)
            {
                return null;
            }

            return new CreditorInvoiceExistingPaymentBuilder(loader, paymentOrderItem, invoice, matchingPayments.First());
        }

        public CreditorInvoiceExistingPaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction, CreditorInvoice invoice, CreditorPayment payment)
            : base(loader, bankTransaction)
        {
            // The invoice and payment are checked against the transaction in order. The first
            // mismatch throws, and nothing is stored until every check passes.
            this.AssertTransactionType(BankTransactionType.Debit);
            payment.AssertTransactionBankAccountEqualsDocumentBankAccount(bankTransaction.BankAccount.Id);

            if (payment.CurrencyId != bankTransaction.TransactionCurrencyId)
            {
                throw new ArgumentException($"Payment currency differs from the bank transaction currency");
            }

            if (payment.Amount != bankTransaction.Amount)
            {
                throw new ArgumentException($"Payment amount [{payment.Amount:f2}] differs from the bank transaction amount [{bankTransaction.Amount:f2}]");
            }

            if (payment.AccountId != invoice.AccountId)
            {
                throw new ArgumentException("Payment account differs from the invoice account");
            }

            // Only a mismatch is rejected: a cleared invoice with a cleared payment passes, and so
            // does an open pair.
            if (invoice.IsCleared != payment.IsCleared)
            {
                throw new InvalidOperationException("Documents have different IsCleared state");
            }

            this.Invoice = invoice;
            this.Payment = payment;
            // The order item is looked up by invoice id, number and processing date, and the
            // lookup may return null. Build uses that null to choose between completing the order
            // item and updating the exchange rate.
            this.PaymentOrderItem = loader.FindRelatedCreditorPaymentOrderItemData(this.Invoice.DocumentId, this.Invoice.DocumentNumber, BankTransactionDateHelper.GetDateForProcessing(bankTransaction));
            this.DocumentsForClearing = LoadDocumentsForClearing(loader, invoice, payment);
        }

        /// <summary>
        /// The order item is wrapped as a BankTransaction so that the base checks and Build run the
        /// same way for both sources.
        /// </summary>
        public CreditorInvoiceExistingPaymentBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem, CreditorInvoice invoice, CreditorPayment payment)
            : base(loader, new BankTransaction(paymentOrderItem))
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            payment.AssertTransactionBankAccountEqualsDocumentBankAccount(paymentOrderItem.BankAccount.Id);

            if (payment.CurrencyId != paymentOrderItem.CurrencyId)
            {
                throw new ArgumentException($"Payment currency differs from the payment order item currency");
            }

            if (payment.Amount != paymentOrderItem.Amount)
            {
                throw new ArgumentException($"Payment amount [{payment.Amount:f2}] differs from the payment order item amount [{paymentOrderItem.Amount:f2}]");
            }

            if (payment.AccountId != invoice.AccountId)
            {
                throw new ArgumentException("Payment account differs from the invoice account");
            }

            // This path is stricter than the bank transaction one: if either document is already
            // cleared, construction fails.
            if (invoice.IsCleared || payment.IsCleared)
            {
                throw new InvalidOperationException("Documents included in a payment order cannot be cleared");
            }

            this.Invoice = invoice;
            this.Payment = payment;
            this.PaymentOrderItem = paymentOrderItem;
            this.DocumentsForClearing = LoadDocumentsForClearing(loader, invoice, payment);
        }

        private static ClearingDocumentCollection LoadDocumentsForClearing(IDataLoader loader, CreditorInvoice invoice, CreditorPayment payment)
        {
            // The invoice and payment are the primary documents. Other open creditor documents
            // related to the invoice become extra candidates, with those two excluded so neither
            // appears twice.
            return new ClearingDocumentCollection(new DocumentData[] { invoice, payment }, loader.FindRelatedCreditorOpenDocuments(invoice).Where(x => x.DocumentId != payment.DocumentId && x.DocumentId != invoice.DocumentId));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();
            commands.AddCommands(this.CreateLinkFinancialStatementItemToCreditorDocumentCommands(this.BankTransaction.FinancialStatementItemId, this.Payment));

            // The order item completion goes into the same first batch as the link commands.
            if (this.PaymentOrderItem != null)
            {
                var paymentOrderItemBuilder = new CompletePaymentOrderItemBuilder(this.Loader, this.PaymentOrderItem, this.Invoice, this.BankTransaction);
                commands.AddCommands(paymentOrderItemBuilder.BuildCreditorInvoice());
            }

            yield return commands;

            // The rate update runs only when there is no payment order item, and its batch is
            // yielded only if its builder returns one.
            if (this.PaymentOrderItem == null)
            {
                var rateBuilder = new UpdateCreditorDocumentExchangeRateBuilder(this.Loader, this.BankTransaction, this.Payment);
                commands = rateBuilder.Build();
                if (commands != null)
                {
                    yield return commands;
                }
            }

            // Clearing always comes last, after the link and any rate change.
            commands = new ClearCreditorInvoiceBuilder(this.BankTransaction, this.Invoice, this.DocumentsForClearing).Build();

            if (commands != null)
            {
                yield return commands;
            }
        }
    }
}
