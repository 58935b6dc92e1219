/*
 * Cancels a document checkout, first on the server and then in the local file state kept by
 * FileService.
 */
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class UndoCheckOutCommand : BaseCommand
    {
        private readonly OpenApiClient client;
        private readonly DocumentModel document;

        /// <summary>
        /// Enabled needs EditData. The command is hidden when checkedOutUserId is 0, meaning no one
        /// holds a checkout.
        /// </summary>
        public UndoCheckOutCommand(DocumentOperations documentOperations, long checkedOutUserId)
        {
            Key = "UndoCheckOut";
            CaptionKey = "UndoCheckOut";
            PictureKey = "clbdocumentscheckoutundo";
            Tooltip = null;
            Enabled = documentOperations.HasFlag(DocumentOperations.EditData);

            if (checkedOutUserId == 0)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            Level = 2;
        }

        public UndoCheckOutCommand(OpenApiClient client, DocumentModel document)
            : this(document.Operations, document.CheckedOutUserId)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // Local files are reset only after the server call succeeds. If the call throws, the
            // local checkout state is left untouched.
            await client.ApiV1PrimeDocumentUndoCheckoutDocumentAsync(new UndoCheckoutDocumentCommand { DocumentId = (int)document.Id }, executionParameters.CancellationToken).ConfigureAwait(false);

            ContainerFactory.GetItem<FileService>(null).UndoCheckOut(document);
        }
    }
}
