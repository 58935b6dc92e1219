/*
 * Builds a debtor refund document from an uncleared document plus a bank transaction, or from the
 * transaction alone for an account. Document fields are copied first so that the transaction copy
 * validates against them.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateDebtorRefundCommand : CreateDocumentCommand
    {
        public CreateDebtorRefundCommand(IDataLoader loader, DocumentData document, IBankTransaction bankTransaction)
        {
            if (document.IsCleared)
            {
                throw new System.ArgumentException(
                    "Is it not allowed to created refunds for cleared document. Document " +
                    document.DocumentNumber + " is cleared");
            }

            this.Document = new DebtorRefund();
            Document.CopyProperties(document);
            Document.CopyProperties(bankTransaction, loader);
        }

        /// <summary>
        /// A new relation GUID is generated each time; no personnel id is assigned.
        /// </summary>
        public CreateDebtorRefundCommand(IDataLoader loader, IBankTransaction bankTransaction, long accountId)
        {
            Document = new DebtorRefund();
            Document.CopyProperties(bankTransaction, loader);
            Document.AccountId = accountId;
            Document.DebtorRelationGuid = System.Guid.NewGuid().ToString();
        }
    }
}
