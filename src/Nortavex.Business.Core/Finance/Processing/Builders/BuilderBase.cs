/*
 * Shared base for builders that turn one bank transaction into batches of commands. A subclass
 * passes the loader and transaction to the constructor and checks the transaction direction with
 * AssertTransactionType. Its Build then yields CommandCollection batches. The two link helpers
 * supply the commands that tie a financial statement item to a newly created creditor or debtor
 * document.
 */
using System.Collections.Generic;
using System.Diagnostics;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    public abstract class BuilderBase : IProcessingBuilder {
        protected static readonly TraceSource Trace = new TraceSource("Business.Financials.Payments");

        public abstract IEnumerable<CommandCollection> Build();


        protected BuilderBase(IDataLoader loader, IBankTransaction bankTransaction) {
            Loader = loader;
            BankTransaction = bankTransaction;
        }

        protected IDataLoader Loader { get; }
        public IBankTransaction BankTransaction { get; }

        /// <summary>
        /// Returns a lazy sequence. For id 0 (no statement item) the sequence is empty. Otherwise
        /// it holds the relation command and then the command marking the item linked, in that
        /// order.
        /// </summary>
        protected IEnumerable<ICommand> CreateLinkFinancialStatementItemToCreditorDocumentCommands(long financialStatementItemId, IDocumentIdProvider paymentId) {
            if (financialStatementItemId == 0) {
                yield break;
            }
            yield return new CreateTransactionRelationToCreditorDocumentCommand(financialStatementItemId, paymentId);
            yield return new SetFinancialStatementItemLinkedCommand(financialStatementItemId);
        }

        protected IEnumerable<ICommand> CreateLinkFinancialStatementItemToDebtorDocumentCommands(long financialStatementItemId, IDocumentIdProvider paymentId) {
            if (financialStatementItemId == 0) {
                yield break;
            }
            yield return new CreateTransactionRelationToDebtorDocumentCommand(financialStatementItemId, paymentId);
            yield return new SetFinancialStatementItemLinkedCommand(financialStatementItemId);
        }

        /// <summary>
        /// Throws ArgumentException naming the concrete builder when the transaction direction
        /// differs. Subclass constructors can call it because the base constructor has already set
        /// BankTransaction by then.
        /// </summary>
        protected void AssertTransactionType(BankTransactionType transactionType) {
            if (BankTransaction.TransactionType != transactionType) {
                throw new System.ArgumentException(
                    $"Builder [{GetType()}] requires bank transaction of type [{transactionType}]");
            }
        }
    }
}
