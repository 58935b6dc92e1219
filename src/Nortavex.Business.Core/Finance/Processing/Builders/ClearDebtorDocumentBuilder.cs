/*
 * Clears debtor documents through the inherited Build, so they are cleared only when none is
 * already cleared and their balance is zero. It supplies only the debtor clearing command, with no
 * discount handling.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders {
    internal class ClearDebtorDocumentBuilder : ClearDocumentsBuilder {
        public ClearDebtorDocumentBuilder(IBankTransaction bankTransaction, IEnumerable<DocumentData> documents) : base(bankTransaction, documents) {
        }

        protected override ClearDocumentsCommand CreateClearDocumentsCommand() {
            return new ClearDebtorDocumentsCommand();
        }
    }
}
