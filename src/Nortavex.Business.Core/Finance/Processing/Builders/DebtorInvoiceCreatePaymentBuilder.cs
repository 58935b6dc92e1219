/*
 * Builds the commands that create a debtor payment for an uncleared debtor invoice matched to a
 * credit bank transaction. It then clears the invoice together with its related open debtor
 * documents. The constructor checks the transaction direction and bank account, and seeds
 * DocumentsForClearing with the invoice plus FindRelatedDebtorOpenDocuments. Build yields the
 * payment creation collection, which also relates the statement item to the new payment and marks
 * it linked. It then yields the clearing collection when one is produced.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    public class DebtorInvoiceCreatePaymentBuilder
        : BuilderBase, IClearingBuilder
    {
        public DebtorInvoice Invoice { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public DebtorInvoiceCreatePaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction,
            DebtorInvoice invoice) : base(loader, bankTransaction)
        {
            Contract.Requires(loader != null);
            Contract.Requires(bankTransaction != null);
            Contract.Requires(invoice != null);
            AssertTransactionType(BankTransactionType.Credit);

            // The bank account is checked at construction, while currency and cleared state are
            // checked only when Build is enumerated.
            if(invoice.BankAccountId != bankTransaction.BankAccount.Id)
                throw new ArgumentException("Document bank account does not match bank transaction bank account");
            
            Invoice = invoice;
            DocumentsForClearing = new ClearingDocumentCollection(Invoice, Loader.FindRelatedDebtorOpenDocuments(Invoice));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            // Build is an iterator, so these exceptions surface on first enumeration.
            if (Invoice.CurrencyId != BankTransaction.TransactionCurrencyId)
            {
                throw new FinancialStatementProcessingException(
                    $"Invoice currency {Invoice.CurrencyId} for invoice {Invoice.DocumentNumber} does not match bank transaction currency {BankTransaction.TransactionCurrencyId}");
            }

            if (Invoice.IsCleared)
            {
                throw new FinancialStatementProcessingException(
                    $"Payment cannot be created for a cleared invoice {Invoice.DocumentNumber}");
            }

            var createPaymentCommand = new CreateDebtorPaymentCommand(Loader, Invoice, BankTransaction);
            var createPaymentCommands = new CommandCollection();
            
            createPaymentCommands.AddCommand(createPaymentCommand);
            // The relation targets the payment produced by the create command, not the invoice.
            var relationCommand = new CreateTransactionRelationToDebtorDocumentCommand(BankTransaction.FinancialStatementItemId, createPaymentCommand.Document);
            createPaymentCommands.AddCommand(relationCommand);
            createPaymentCommands.AddCommand(new SetFinancialStatementItemLinkedCommand(BankTransaction.FinancialStatementItemId));

            yield return createPaymentCommands;

            // Runs only after the caller asks past the first collection, adding the new payment to
            // the invoice and its open documents before clearing.
            DocumentsForClearing.Add(createPaymentCommand.Document);
            var clearingCommands = new ClearDebtorDocumentBuilder(BankTransaction, DocumentsForClearing).Build();

            // A null clearing result means Build yields only the creation collection.
            if (clearingCommands != null)
            {
                yield return clearingCommands;
            }
        }
    }
}
