/*
 * Processes a debit bank transaction that matches an existing creditor payment. It yields a link
 * batch, then an exchange-rate batch, then a batch that clears the payment against related open
 * creditor documents. The last two are skipped when their builders return null.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System.Collections.Generic;
    using CashManagement;
    using Commands;
    using Structures;

    public class ExistingCreditorPaymentBuilder : BuilderBase, IClearingBuilder, IProcessingBuilder
    {
        public CreditorPayment Payment { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public ExistingCreditorPaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction, CreditorPayment payment)
            : base(loader, bankTransaction)
        {
            this.AssertTransactionType(BankTransactionType.Debit);
            // The payment's properties must agree with the transaction's before the payment is
            // stored.
            payment.AssertBankTransactionPropertiesEqualDocumentProperties(this.BankTransaction);
            this.Payment = payment;
            // The clearing candidates are loaded at construction, with the payment as the primary
            // document.
            this.DocumentsForClearing = new ClearingDocumentCollection(this.Payment, this.Loader.FindRelatedCreditorOpenDocuments(this.Payment));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();

            commands.AddCommands(this.CreateLinkFinancialStatementItemToCreditorDocumentCommands(this.BankTransaction.FinancialStatementItemId, this.Payment));

            yield return commands;

            // Only a non-null rate batch is yielded, and it always precedes clearing.
            var rateBuilder = new UpdateCreditorDocumentExchangeRateBuilder(this.Loader, this.BankTransaction, this.Payment);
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
