/*
 * Command setting a creditor document's edit status; both values are fixed at construction.
 */
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorDocumentStatusCommand : ICommand
    {
        public long DocumentId { get; }
        public DocumentEditStatus Status { get; }

        public SetCreditorDocumentStatusCommand(long documentId, DocumentEditStatus status)
        {
            this.DocumentId = documentId;
            this.Status = status;
        }
    }
}
