/*
 * Marks a document as published for web users by sending a publication status change to the
 * server, after the user confirms. The command is hidden once the document is already web active
 * and is enabled only with EditData. UnpublishForWebUserCommand is its mirror.
 */
using System;
using System.Threading.Tasks;
using OblaTec.BusinessSuite.Documents;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class PublishForWebUserCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly OpenApiClient client;

        public PublishForWebUserCommand(DocumentOperations documentOperations, bool isPublishedForWebUsers)
        {
            Key = "MarkAsWebActive";
            CaptionKey = "MarkAsWebActive";
            PictureKey = "Website";
            Level = 2;
 
            // Already published documents hide this command, so a document shows only one of the
            // publish and unpublish commands.
            if (isPublishedForWebUsers is true)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            Enabled = (documentOperations.HasFlag(DocumentOperations.EditData));
        }

        public PublishForWebUserCommand(OpenApiClient client, DocumentModel document) : this(document.Operations, document.IsWebActive)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // A declined confirmation returns without contacting the server.
            if (!DocumentWebActiveConfirmation.GetDocumentConfirmation(document.Id, document.BusinessItem))
                return;

            await this.client.ApiV1PrimeDocumentChangeDocumentPublicationStatusAsync(new ChangeDocumentPublicationStatusCommand
            {
                DocumentId = (int)document.Id,
                DocumentPublicationStatus = DocumentPublicationStatus.Published
            }, executionParameters.CancellationToken);
        }
    }
}
