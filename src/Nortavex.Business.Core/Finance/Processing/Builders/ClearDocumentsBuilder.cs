/*
 * Holds the transaction and documents for a clearing builder. Build returns either one collection
 * with a clearing command covering all the documents, or null.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    /// <summary>
    /// Create command to clear the given documents when none is cleared and their balance is zero
    /// </summary>
    internal abstract class ClearDocumentsBuilder {
        protected static readonly TraceSource Trace = new TraceSource("Business.Financials.Payments");
        protected IBankTransaction BankTransaction { get; }
        protected IEnumerable<DocumentData> Documents { get; }

        public ClearDocumentsBuilder(IBankTransaction bankTransaction, IEnumerable<DocumentData> documents) {
            BankTransaction = bankTransaction;
            Documents = documents;
        }

        /// <summary>
        /// Checks run in order: any already-cleared document, or a nonzero CalculateBalance result,
        /// returns null, so callers must test for null. Only after both checks pass is the subclass
        /// command created and every document added to it.
        /// </summary>
        public virtual CommandCollection Build() {
            if (Documents.Any(d => d.IsCleared)) {
                return null;
            }
            if (Documents.CalculateBalance() != 0.00m) {
                return null;
            }
            var command = CreateClearDocumentsCommand();
            command.AddDocuments(Documents);
            return new CommandCollection(command);
        }

        protected abstract ClearDocumentsCommand CreateClearDocumentsCommand();
    }
}
