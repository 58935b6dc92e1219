/*
 * Relates a financial statement item to a debtor document; the id is resolved lazily through the
 * provider.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateTransactionRelationToDebtorDocumentCommand : CreateFinancialStatementItemRelationToDocumentCommand
    {
        public CreateTransactionRelationToDebtorDocumentCommand(long financialStatementItemId, Structures.IDocumentIdProvider documentId)
            : base(financialStatementItemId, documentId)
        {
        }
    }
}
