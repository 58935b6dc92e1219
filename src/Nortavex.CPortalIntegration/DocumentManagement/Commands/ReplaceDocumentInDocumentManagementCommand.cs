/*
 * Copies this document's file over another managed document that the user picks, the reverse of
 * ReplaceDocumentFromDocumentManagementCommand. Visibility and enabled state follow the same lock,
 * attachment, archive and EditData rules. Execute browses for the target and fetches a copy of
 * this document's file. It then loads the chosen document to build its file object and hands both
 * to ReplaceDocumentService with the chosen id.
 */
using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using Nortavex.Business;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class ReplaceDocumentInDocumentManagementCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly Portal portal;
        private readonly OpenApiClient client;

        public ReplaceDocumentInDocumentManagementCommand(DocumentOperations documentOperations, long lockUserId, bool isAttachment, bool isArchived)
        {
            Key = "ReplaceDocument";
            CaptionKey = "ReplaceDocumentInDocumentManagement";
            PictureKey = "ClbDocumentReplace";
            Tooltip = null;
            Enabled = (documentOperations.HasFlag(DocumentOperations.EditData));
            if (lockUserId != 0 || !isAttachment || isArchived)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            this.Level = 2;
        }

        public ReplaceDocumentInDocumentManagementCommand(DocumentModel document, OpenApiClient openApiClient, Portal portal)
            : this(document.Operations, document.CheckedOutUserId, document.IsAttachment, document.IsArchived)
        {
            this.document = document;
            this.portal = portal;
            client = openApiClient;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            MessageBoxButton onCancel = MessageBoxButton.Cancel;
            var itemId = document.BusinessItem.Browse(Constants.DocumentManagement.Objects.Document.Guid, $"/{document.DisplayFilename}", string.Empty, string.Empty, ref onCancel);
            // Cancelling or selecting nothing (id 0) stops before any file is fetched.
            if (onCancel != MessageBoxButton.OK || itemId == 0)
                return;

            // The source here is this document and the chosen one is the target, so the id passed
            // on later is itemId, not document.Id.
            var filePath = await ContainerFactory.GetItem<FileService>().GetCopy(document, executionParameters.CancellationToken);

            var chosenDocument = new DocumentModel(portal, itemId);
            await chosenDocument.LoadDocument();
            // The target file object is built from the loaded chosen document's name and guid.
            var destDocument = new FileObject(portal, chosenDocument.DisplayFilename, chosenDocument.Guid.ToString());

            await new ReplaceDocumentService(this.portal, this.client).ReplaceDocument(filePath, itemId, destDocument, executionParameters.CancellationToken).ConfigureAwait(false);
        }
    }
}
