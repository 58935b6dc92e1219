/*
 * Turns a debit bank transaction into a creditor payment on the given account, then tries to clear
 * that payment together with the purchase documents collected in DocumentsForClearing. Build first
 * yields the payment and its statement link as one collection. Only when enumeration continues
 * does it yield a second collection, and only if the clearing builder returns one.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    public class CreateCreditorPaymentBuilder : BuilderBase, IClearingBuilder {
        public long AccountId { get; }
        public ClearingDocumentCollection DocumentsForClearing { get; }

        /// <summary>
        /// A zero account id throws ArgumentException, and so does a transaction that is not a
        /// debit.
        /// </summary>
        public CreateCreditorPaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction, long accountId) : base(loader, bankTransaction) {
            if (accountId == 0) {
                throw new System.ArgumentException(nameof(accountId));
            }
            AssertTransactionType(BankTransactionType.Debit);
            AccountId = accountId;
            DocumentsForClearing = new ClearingDocumentCollection(DocumentType.Purchase);
        }

        public override IEnumerable<CommandCollection> Build() {
            var cmdCollection = new CommandCollection();

            var createPaymentCommand = new CreateCreditorPaymentCommand(Loader, BankTransaction, AccountId);
            cmdCollection.AddCommand(createPaymentCommand);
            cmdCollection.AddCommands(CreateLinkFinancialStatementItemToCreditorDocumentCommands(BankTransaction.FinancialStatementItemId, createPaymentCommand.Document));
            yield return cmdCollection;

            // Add returns false and skips the payment when its type is not Purchase or its id is
            // already present. That result is ignored here.
            DocumentsForClearing.Add(createPaymentCommand.Document);
            var builder = new ClearCreditorDocumentBuilder(BankTransaction, DocumentsForClearing);
            var clearingCommand = builder.Build();
            if (clearingCommand != null) {
                yield return clearingCommand;
            }
        }
    }
}
