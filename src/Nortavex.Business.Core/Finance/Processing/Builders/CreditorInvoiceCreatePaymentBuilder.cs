/*
 * Builds the commands that create a creditor payment for an uncleared creditor invoice matched to
 * a debit bank transaction, then clear the invoice together with its related open creditor
 * documents. Both constructors fill DocumentsForClearing with the invoice plus what
 * FindRelatedCreditorOpenDocuments returns. The first constructor looks up a related payment order
 * item by invoice id, number and processing date. The second takes the payment order item directly
 * and wraps it in a new BankTransaction. Build yields up to two collections in order: payment
 * creation with statement linking and optional payment order completion, then clearing.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class CreditorInvoiceCreatePaymentBuilder
        : BuilderBase, IClearingBuilder
    {
        public CreditorInvoice Invoice { get; }

        public PaymentOrderItem PaymentOrderItem { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public CreditorInvoiceCreatePaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction,
            CreditorInvoice invoice) : base(loader, bankTransaction)
        {
            Contract.Requires(loader != null);
            Contract.Requires(bankTransaction != null);
            Contract.Requires(invoice != null);
            // Rejects credit transactions before anything is loaded.
            AssertTransactionType(BankTransactionType.Debit);

            Invoice = invoice;
            // Null when no related payment order item is found; Build then skips the payment order
            // step.
            PaymentOrderItem = loader.FindRelatedCreditorPaymentOrderItemData(Invoice.DocumentId,
                Invoice.DocumentNumber, BankTransactionDateHelper.GetDateForProcessing(BankTransaction));
            DocumentsForClearing = new ClearingDocumentCollection(Invoice,
                Loader.FindRelatedCreditorOpenDocuments(Invoice));
        }

        /// <summary>
        /// Used when the payment order item is already known, so no lookup by date is needed.
        /// </summary>
        public CreditorInvoiceCreatePaymentBuilder(IDataLoader loader, PaymentOrderItem paymentOrderItem,
            CreditorInvoice invoice) : base(loader, new BankTransaction(paymentOrderItem))
        {
            Contract.Requires(loader != null);
            Contract.Requires(paymentOrderItem != null);
            Contract.Requires(invoice != null);
            AssertTransactionType(BankTransactionType.Debit);

            PaymentOrderItem = paymentOrderItem;
            Invoice = invoice;

            DocumentsForClearing = new ClearingDocumentCollection(Invoice,
                Loader.FindRelatedCreditorOpenDocuments(Invoice));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            // Build is an iterator, so these checks throw on first enumeration, not when Build is
            // called.
            if (Invoice.IsCleared)
            {
                throw new FinancialStatementProcessingException(
                    $"Payment cannot be created for a cleared invoice {Invoice.DocumentNumber}");
            }

            if (Invoice.CurrencyId != BankTransaction.TransactionCurrencyId)
            {
                throw new FinancialStatementProcessingException(
                    $"Document currency {Invoice.CurrencyId} for invoice {Invoice.DocumentNumber} does not match bank transaction currency {BankTransaction.TransactionCurrencyId}");
            }

            // Throws when the transaction's bank account is not the invoice's bank account.
            Invoice.AssertTransactionBankAccountEqualsDocumentBankAccount(BankTransaction.BankAccount.Id);

            var createPaymentCommands = new CommandCollection();
            var createPaymentCommand = new CreateCreditorPaymentCommand(Loader, Invoice, BankTransaction);
            createPaymentCommands.AddCommand(createPaymentCommand);
            // The link commands receive the Document exposed by the create command, so the
            // statement item is tied to the new payment rather than to the invoice.
            createPaymentCommands.AddCommands(
                CreateLinkFinancialStatementItemToCreditorDocumentCommands(BankTransaction.FinancialStatementItemId,
                    createPaymentCommand.Document));

            // Excludes the invoice itself, so the balance handed to the payment order item covers
            // only the other open documents.
            var remainingInvoices = DocumentsForClearing.Where(d => d.DocumentId != Invoice.DocumentId).ToList();

            if (PaymentOrderItem != null)
            {
                var paymentOrderItemBuilder =
                    new CompletePaymentOrderItemBuilder(Loader, PaymentOrderItem,
                        new PaymentOrderItemDocument(Invoice, remainingInvoices.CalculateBalance()), BankTransaction);
                createPaymentCommands.AddCommands(paymentOrderItemBuilder.BuildCreditorInvoice());
            }

            yield return createPaymentCommands;

            // Runs only when the caller moves past the first collection, so the new payment joins
            // the clearing set after the creation commands have been handed out.
            DocumentsForClearing.Add(createPaymentCommand.Document);
            var clearingCommands = new ClearCreditorInvoiceBuilder(BankTransaction, Invoice, DocumentsForClearing).Build();

            // The clearing builder can return null; Build then yields only the creation
            // collection.
            if (clearingCommands != null)
            {
                yield return clearingCommands;
            }
        }
    }
}
