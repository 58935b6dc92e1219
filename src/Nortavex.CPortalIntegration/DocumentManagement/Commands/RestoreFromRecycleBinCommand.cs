/*
 * Restores a document from the recycle bin through the OpenApiClient, sending its id narrowed to
 * int. It is the counterpart of DeleteToRecycleBinCommand and is enabled by the Edit operation
 * rather than Delete.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class RestoreFromRecycleBinCommand : BaseCommand
    {
        private readonly OpenApiClient client;
        private readonly DocumentModel document;

        public RestoreFromRecycleBinCommand(DocumentOperations documentOperations)
        {
            Key = "RestoreFromRecycleBin";
            CaptionKey = "RestoreFromRecycleBin";
            PictureKey = "RestoreFromRecycleBin";
            Enabled = documentOperations.HasFlag(DocumentOperations.Edit);
        }

        /// <summary>
        /// The client and document come only from this constructor, which Execute needs.
        /// </summary>
        public RestoreFromRecycleBinCommand(OpenApiClient client, DocumentModel document) : this(document.Operations)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            await client.ApiV1PrimeDocumentRestoreFromRecycleBinAsync(new RestoreDocumentFromRecycleBinCommand
            {
                DocumentId = (int)document.Id
            }, executionParameters.CancellationToken).ConfigureAwait(false);
        }

    }
}
