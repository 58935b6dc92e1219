/*
 * Processes an incoming (credit) bank transaction that matches an existing debtor payment. It
 * yields a link batch, an optional exchange-rate batch and an optional batch that clears the
 * payment against related open debtor documents.
 */
namespace Nortavex.Business.Finance.Processing.Builders
{
    using System.Collections.Generic;
    using CashManagement;
    using Commands;
    using Structures;

    public class ExistingDebtorPaymentBuilder : BuilderBase, IClearingBuilder, IProcessingBuilder
    {
        public DebtorPayment Payment { get; }

        public ClearingDocumentCollection DocumentsForClearing { get; }

        public ExistingDebtorPaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction, DebtorPayment payment)
            : base(loader, bankTransaction)
        {
            this.AssertTransactionType(BankTransactionType.Credit);
            // The payment must agree with the transaction's properties before it is stored.
            payment.AssertBankTransactionPropertiesEqualDocumentProperties(this.BankTransaction);
            this.Payment = payment;
            // The candidates are taken from debtor documents related to the payment and gathered
            // at construction time.
            this.DocumentsForClearing = new ClearingDocumentCollection(this.Payment, this.Loader.FindRelatedDebtorOpenDocuments(this.Payment));
        }

        public override IEnumerable<CommandCollection> Build()
        {
            var commands = new CommandCollection();

            commands.AddCommands(this.CreateLinkFinancialStatementItemToDebtorDocumentCommands(this.BankTransaction.FinancialStatementItemId, this.Payment));

            yield return commands;

            var rateBuilder = new UpdateDebtorDocumentExchangeRateBuilder(this.Loader, this.BankTransaction, this.Payment);
            // This batch is yielded only when the rate builder returns one.
            commands = rateBuilder.Build();
            if (commands != null)
            {
                yield return commands;
            }

            // Clearing is attempted last, even when no rate batch was produced.
            commands = new ClearDebtorDocumentBuilder(this.BankTransaction, this.DocumentsForClearing).Build();

            if (commands != null)
            {
                yield return commands;
            }
        }
    }
}
