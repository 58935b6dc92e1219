/*
 * Sets a document's publication status to unpublished for web users. It mirrors
 * PublishForWebUserCommand: it is hidden when the document is not web active and enabled with
 * EditData, but it asks for no confirmation before sending.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class UnpublishForWebUserCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly OpenApiClient client;

        public UnpublishForWebUserCommand(DocumentOperations documentOperations, bool isPublishedForWebUsers)
        {
            Key = "MarkAsWebInactive";
            CaptionKey = "MarkAsWebInactive";
            PictureKey = "Website";
            Level = 2;
            // Documents that are not published hide this command, so a document shows either
            // publish or unpublish, never both.
            if (isPublishedForWebUsers is false)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }
            Enabled = (documentOperations.HasFlag(DocumentOperations.EditData));

        }

        /// <summary>
        /// The document's IsWebActive drives the visibility check in the other constructor.
        /// </summary>
        public UnpublishForWebUserCommand(OpenApiClient client, DocumentModel document) : this(document.Operations, document.IsWebActive)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            await this.client.ApiV1PrimeDocumentChangeDocumentPublicationStatusAsync(new ChangeDocumentPublicationStatusCommand
            {
                DocumentId = (int)document.Id,
                DocumentPublicationStatus = DocumentPublicationStatus.Unpublished
            }, executionParameters.CancellationToken);
        }
    }
}
