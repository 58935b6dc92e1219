/*
 * Specializes ClearDocumentsBuilder for creditor documents. The constructor passes the transaction
 * and documents straight to the base.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Builders
{
    internal class ClearCreditorDocumentBuilder : ClearDocumentsBuilder
    {
        public ClearCreditorDocumentBuilder(IBankTransaction bankTransaction, IEnumerable<DocumentData> documents) : base(
            bankTransaction, documents)
        {
        }

        /// <summary>
        /// This is the only override. It supplies a ClearCreditorDocumentsCommand as the clearing
        /// command the base builds.
        /// </summary>
        protected override ClearDocumentsCommand CreateClearDocumentsCommand()
        {
            return new ClearCreditorDocumentsCommand();
        }
    }
}
