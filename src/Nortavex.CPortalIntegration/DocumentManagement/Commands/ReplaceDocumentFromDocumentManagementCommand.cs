/*
 * Lets the user pick another managed document and replaces this document's file with a copy of the
 * picked one's content. Visibility and enabled state come from the document's lock, attachment,
 * archive and EditData values. Execute browses for the source and loads it. It then fetches a copy
 * of the source's file through FileService. Finally it passes that path, this document's id and a
 * file object built from this document to ReplaceDocumentService.
 */
using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using Nortavex.Business;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class ReplaceDocumentFromDocumentManagementCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly Portal portal;
        private readonly OpenApiClient openApiClient;

        public ReplaceDocumentFromDocumentManagementCommand(DocumentOperations documentOperations, long lockUserId, bool isAttachment, bool isArchived)
        {
            Key = "ReplaceAttachment";
            CaptionKey = "ReplaceDocumentfromdocumentmanagement";
            PictureKey = "ClbDocumentReplace";
            Tooltip = null;
            Enabled = (documentOperations.HasFlag(DocumentOperations.EditData));
            // The command is hidden while anyone holds a lock, for non-attachments and for
            // archived documents. For example, an attachment with lock user 0 that is not archived
            // stays visible.
            if (lockUserId != 0 || !isAttachment || isArchived)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            this.Level = 2;
        }

        public ReplaceDocumentFromDocumentManagementCommand(DocumentModel document, OpenApiClient openApiClient, Portal portal)
            : this(document.Operations, document.CheckedOutUserId, document.IsAttachment, document.IsArchived)
        {
            this.portal = portal;
            this.openApiClient = openApiClient;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            MessageBoxButton onCancel = MessageBoxButton.Cancel;
            // Browse starts from a path built from the display file name and reports through
            // onCancel which button closed it.
            var itemId = document.BusinessItem.Browse(Constants.DocumentManagement.Objects.Document.Guid, $"/{document.DisplayFilename}", string.Empty, string.Empty, ref onCancel);
            // Any button other than OK, or no selected item (id 0), ends the command before
            // anything is loaded or changed.
            if (onCancel != MessageBoxButton.OK || itemId == 0)
                return;

            // Here the picked document is the source; this document is the target that receives
            // the content.
            var sourceDocument = new DocumentModel(portal, itemId);
            await sourceDocument.LoadDocument();
            var destDocument = new FileObject(portal, document.DisplayFilename, document.Guid.ToString());

            var filePath = await ContainerFactory.GetItem<FileService>().GetCopy(sourceDocument, executionParameters.CancellationToken);
            await new ReplaceDocumentService(this.portal, this.openApiClient).ReplaceDocument(filePath, document.Id, destDocument, executionParameters.CancellationToken).ConfigureAwait(false);
        }
    }
}
