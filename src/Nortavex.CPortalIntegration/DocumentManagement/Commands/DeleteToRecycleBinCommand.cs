/*
 * Moves a document to the recycle bin through the OpenApiClient, sending an empty reason. The
 * command is kept hidden from menus and is enabled only with the Delete operation.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class DeleteToRecycleBinCommand : BaseCommand
    {
        private readonly OpenApiClient client;
        private readonly DocumentModel document;

        public DeleteToRecycleBinCommand(DocumentOperations documentOperations)
        {
            Key = "Delete";
            CaptionKey = "Delete";
            PictureKey = "delete";
            VisibilityModes = CommandVisibilityModes.None; // The command should be invisible to end uses as there is only one place where this is implemented (webapp).
                                                           // Each functionality should have its own explicit command (e.g. DeleteDocumentCommand)
            Enabled = documentOperations.HasFlag(DocumentOperations.Delete);
        }

        /// <summary>
        /// The document's own Operations decide Enabled; client and document are set only here, so
        /// Execute needs this constructor.
        /// </summary>
        public DeleteToRecycleBinCommand(OpenApiClient client, DocumentModel document) : this(document.Operations)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // Execute checks Enabled again, so a call without the Delete operation throws
            // BW2SecurityException before any request reaches the server.
            if (!Enabled)
            {
                throw new OblaTec.BW2Global.BW2SecurityException("No Delete Permission");
            }
            await client.ApiV1PrimeDocumentSendToRecycleBinAsync(new SendDocumentToRecycleBinCommand
            {
                DocumentId = (int)document.Id,
                Reason = string.Empty
            }, executionParameters.CancellationToken).ConfigureAwait(false);
        }
    }
}
