using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    /// <summary>
    /// Creates a creditor refund for a credit transaction and links it to the statement item; no
    /// clearing is attempted.
    /// </summary>
    public class CreateCreditorRefundBuilder : BuilderBase {
        public long AccountId { get; }

        /// <summary>
        /// Account id 0 and non-credit transactions throw ArgumentException.
        /// </summary>
        public CreateCreditorRefundBuilder(IDataLoader loader, IBankTransaction bankTransaction, long accountId) : base(loader, bankTransaction) {
            if (accountId == 0) {
                throw new System.ArgumentException(nameof(accountId));
            }
            AssertTransactionType(BankTransactionType.Credit);
            AccountId = accountId;
        }

        public override IEnumerable<CommandCollection> Build() {
            var cmdCollection = new CommandCollection();

            var createPaymentCommand = new CreateCreditorRefundCommand(Loader, BankTransaction, AccountId);
            cmdCollection.AddCommand(createPaymentCommand);
            // With statement item id 0 the refund is created without a link.
            cmdCollection.AddCommands(CreateLinkFinancialStatementItemToCreditorDocumentCommands(BankTransaction.FinancialStatementItemId, createPaymentCommand.Document));
            yield return cmdCollection;
        }
    }
}
