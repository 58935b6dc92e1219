/*
 * Processes an incoming (credit) bank transaction that matches an existing creditor refund. It
 * yields a link batch, an optional exchange-rate batch and an optional batch that clears the
 * refund against related open creditor documents.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System.Collections.Generic;
    using CashManagement;
    using Commands;
    using Structures;

    public class ExistingCreditorRefundBuilder : BuilderBase, IClearingBuilder, IProcessingBuilder
    {
        public CreditorRefund CreditorRefund { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public ExistingCreditorRefundBuilder(IDataLoader loader, IBankTransaction bankTransaction, CreditorRefund creditorRefund)
            : base(loader, bankTransaction)
        {
            // A refund from a creditor arrives as money in, so only credit transactions are
            // accepted.
            this.AssertTransactionType(BankTransactionType.Credit);
            // The refund's properties must match the transaction's, or construction fails before
            // anything is stored.
            creditorRefund.AssertBankTransactionPropertiesEqualDocumentProperties(this.BankTransaction);
            this.CreditorRefund = creditorRefund;
            // The related open creditor documents are read once here and reused by the clearing
            // step in Build.
            this.DocumentsForClearing = new ClearingDocumentCollection(this.CreditorRefund, this.Loader.FindRelatedCreditorOpenDocuments(this.CreditorRefund));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();

            commands.AddCommands(this.CreateLinkFinancialStatementItemToCreditorDocumentCommands(this.BankTransaction.FinancialStatementItemId, this.CreditorRefund));

            yield return commands;

            var rateBuilder = new UpdateCreditorDocumentExchangeRateBuilder(this.Loader, this.BankTransaction, this.CreditorRefund);
            // A null from the rate builder means no rate batch, and the flow continues to
            // clearing.
            commands = rateBuilder.Build();
            if (commands != null)
            {
                yield return commands;
            }

            commands = new ClearCreditorDocumentBuilder(this.BankTransaction, this.DocumentsForClearing).Build();

            if (commands != null)
            {
                yield return commands;
            }
        }
    }
}
