/*
 * Relates a financial statement item to a creditor document; the id is resolved lazily through the
 * provider.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateTransactionRelationToCreditorDocumentCommand : CreateFinancialStatementItemRelationToDocumentCommand
    {
        public CreateTransactionRelationToCreditorDocumentCommand(long financialStatementItemId, Structures.IDocumentIdProvider documentId)
            : base(financialStatementItemId, documentId)
        {
        }
    }
}
