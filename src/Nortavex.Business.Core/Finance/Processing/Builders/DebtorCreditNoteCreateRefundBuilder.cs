/*
 * Creates a new debtor refund for an outgoing payment that settles a debtor credit note. It links
 * the refund to the statement item, then clears it together with the credit note and the related
 * open debtor documents. The constructor only gathers the clearing candidates. The checks for
 * cleared state, currency and bank account run when Build is first enumerated.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System.Collections.Generic;
    using CashManagement;
    using Commands;
    using Structures;

    public class DebtorCreditNoteCreateRefundBuilder : BuilderBase
    {
        private DebtorCreditNote CreditNote { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public DebtorCreditNoteCreateRefundBuilder(IDataLoader loader, IBankTransaction bankTransaction, DebtorCreditNote creditNote)
            : base(loader, bankTransaction)
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            this.CreditNote = creditNote;

            // The candidates are loaded once, at construction, so later changes in the store are
            // not seen by Build.
            this.DocumentsForClearing = new ClearingDocumentCollection(this.CreditNote, this.Loader.FindRelatedDebtorOpenDocuments(this.CreditNote));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            // These checks happen inside the iterator, so an invalid credit note still builds and
            // fails only when batches are requested.
            if (this.CreditNote.IsCleared)
            {
                throw new FinancialStatementProcessingException($"Refund cannot be created for a cleared credit note {this.CreditNote.DocumentNumber}");
            }

            if (this.CreditNote.CurrencyId != this.BankTransaction.TransactionCurrencyId)
            {
                throw new FinancialStatementProcessingException(
                    $"Document currency {this.CreditNote.CurrencyId} for credit note {this.CreditNote.DocumentNumber} does not match bank transaction currency {this.BankTransaction.TransactionCurrencyId}");
            }

            this.CreditNote.AssertTransactionBankAccountEqualsDocumentBankAccount(this.BankTransaction.BankAccount.Id);

            var commands = new CommandCollection();

            // The document exposed by the refund command is reused by the relation command and the
            // clearing set, so all three refer to the same refund.
            var createRefundCommand = new CreateDebtorRefundCommand(this.Loader, this.CreditNote, this.BankTransaction);
            commands.AddCommand(createRefundCommand);

            var createTrRelCommand = new CreateTransactionRelationToDebtorDocumentCommand(this.BankTransaction.FinancialStatementItemId, createRefundCommand.Document);
            commands.AddCommand(createTrRelCommand);
            commands.AddCommand(new SetFinancialStatementItemLinkedCommand(this.BankTransaction.FinancialStatementItemId));

            yield return commands;

            // clear with itself
            this.DocumentsForClearing.Add(createRefundCommand.Document);

            var clearingCommands = new ClearDebtorDocumentBuilder(this.BankTransaction, this.DocumentsForClearing).Build();
            // A null result from the clearing builder means that no clearing batch is yielded.
            if (clearingCommands != null)
            {
                yield return clearingCommands;
            }
        }
    }
}
