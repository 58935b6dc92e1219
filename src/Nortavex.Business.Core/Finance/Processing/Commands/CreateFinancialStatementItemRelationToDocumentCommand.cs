/*
 * Base command that relates a financial statement item to a document. It holds the item id and an
 * id provider that is read later.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public abstract class CreateFinancialStatementItemRelationToDocumentCommand : ICommand
    {
        public long FinancialStatementItemId { get; }

        /// <summary>
        /// Stores the provider rather than an id, so that the id can be resolved after the document
        /// has been created.
        /// </summary>
        public IDocumentIdProvider DocumentId { get; }

        public CreateFinancialStatementItemRelationToDocumentCommand(long financialStatementItemId, IDocumentIdProvider documentId)
        {
            FinancialStatementItemId = financialStatementItemId;
            DocumentId = documentId;
        }
    }
}
