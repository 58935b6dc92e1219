/*
 * Builds a creditor refund document, either from an uncleared existing document plus a bank
 * transaction, or from the transaction alone for a given account with a fresh relation GUID.
 * Document fields are copied before the transaction fields so that the transaction's company, site
 * and bank account are checked against them.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateCreditorRefundCommand : CreateDocumentCommand
    {
        public CreateCreditorRefundCommand(IDataLoader loader, DocumentData document, IBankTransaction bankTransaction)
        {
            if (document.IsCleared)
            {
                throw new System.ArgumentException(
                    "Is it not allowed to created refunds for cleared document. Document " +
                    document.DocumentNumber + " is cleared");
            }

            this.Document = new CreditorRefund();
            Document.CopyProperties(document);
            Document.CopyProperties(bankTransaction, loader);
        }

        /// <summary>
        /// No personnel id is set here, so it keeps its default of zero.
        /// </summary>
        public CreateCreditorRefundCommand(IDataLoader loader, IBankTransaction bankTransaction, long accountId)
        {
            Document = new CreditorRefund();
            Document.CopyProperties(bankTransaction, loader);
            Document.AccountId = accountId;
            Document.DebtorRelationGuid = System.Guid.NewGuid().ToString();
        }
    }
}
