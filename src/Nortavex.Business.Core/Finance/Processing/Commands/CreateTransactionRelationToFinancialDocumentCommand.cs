/*
 * Relates a financial statement item to a financial document, for example one from
 * CreateSingleFinancialDocumentCommand.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateTransactionRelationToFinancialDocumentCommand : CreateFinancialStatementItemRelationToDocumentCommand
    {
        public CreateTransactionRelationToFinancialDocumentCommand(long financialStatementItemId, Structures.IDocumentIdProvider documentId)
            : base(financialStatementItemId, documentId)
        {
        }
    }
}
