/*
 * Command setting a debtor document's edit status; both values are fixed at construction.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetDebtorDocumentStatusCommand : ICommand
    {
        public long DocumentId { get; }
        public DocumentEditStatus Status { get; }

        public SetDebtorDocumentStatusCommand(long documentId, DocumentEditStatus status)
        {
            this.DocumentId = documentId;
            this.Status = status;
        }
    }
}
