/*
 * Turns a credit bank transaction into a debtor payment on the given account, then tries to clear
 * that payment together with the sales documents collected in DocumentsForClearing. Build first
 * yields the payment and its statement link as one collection. Only when enumeration continues
 * does it yield a second clearing collection, and only if clearing is possible.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    public class CreateDebtorPaymentBuilder : BuilderBase, IClearingBuilder {
        public long AccountId { get; }
        public ClearingDocumentCollection DocumentsForClearing { get; }

        /// <summary>
        /// A zero account id throws ArgumentException, and so does a transaction that is not a
        /// credit.
        /// </summary>
        public CreateDebtorPaymentBuilder(IDataLoader loader, IBankTransaction bankTransaction, long accountId) : base(loader, bankTransaction) {
            if (accountId == 0) {
                throw new System.ArgumentException(nameof(accountId));
            }
            AssertTransactionType(BankTransactionType.Credit);
            AccountId = accountId;
            DocumentsForClearing = new ClearingDocumentCollection(DocumentType.Sales);
        }

        public override IEnumerable<CommandCollection> Build() {
            var cmdCollection = new CommandCollection();

            var createPaymentCommand = new CreateDebtorPaymentCommand(Loader, BankTransaction, AccountId);
            cmdCollection.AddCommand(createPaymentCommand);
            cmdCollection.AddCommands(CreateLinkFinancialStatementItemToDebtorDocumentCommands(BankTransaction.FinancialStatementItemId, createPaymentCommand.Document));
            yield return cmdCollection;

            // Adding the new payment before building means it is cleared together with the sales
            // documents already collected. Clearing happens only if none of them is cleared and
            // their balance, payment included, is zero. A null result yields nothing.
            DocumentsForClearing.Add(createPaymentCommand.Document);
            var builder = new ClearDebtorDocumentBuilder(BankTransaction, DocumentsForClearing);
            var clearingCommand = builder.Build();
            if (clearingCommand != null) {
                yield return clearingCommand;
            }
        }
    }
}
