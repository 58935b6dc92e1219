/*
 * Checks out a document for editing and opens its local file. Execute first validates access and
 * rejects archived documents, then registers the checkout on the server along with this machine's
 * name. It then either downloads the file through FileService or reuses the existing local
 * checkout file, and finally opens it for editing.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using System;
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class EditCommand : BaseCommand
    {
        private readonly DocumentModel document;

        private readonly OpenApiClient client;

        private readonly Portal portal;

        private readonly ITranslationService translationService;

        public EditCommand(DocumentOperations documentOperations)
        {
            Key = "EditDocument";
            CaptionKey = "Edit";
            PictureKey = "ClbDocumentsCheckout";
            Tooltip = "Edit";
            VisibilityModes = CommandVisibilityModes.FormActions | CommandVisibilityModes.FormToolbar | CommandVisibilityModes.ContextMenu | CommandVisibilityModes.Ribbon;
            Level = 2;
            Enabled = documentOperations.HasFlag(DocumentOperations.EditData);
        }

        /// <summary>
        /// The translation service is resolved from the container here, so this constructor must be
        /// used before Execute.
        /// </summary>
        public EditCommand(OpenApiClient client, Portal portal, DocumentModel document)
            : this(document.Operations)
        {
            this.client = client;
            this.portal = portal;
            this.document = document;
            this.translationService = ContainerFactory.GetItem<ITranslationService>(null);
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // Progress is only updated when a progress bar is already visible. Execute never shows
            // one itself.
            if (this.portal.Application.ProgressBarProvider.ProgressBarVisible)
            {
                portal.Application.ProgressBarProvider.ProgressBarText = translationService.GetTranslationByKey("EditDocument");
                portal.Application.ProgressBarProvider.ProgressBarPercent = 90;
            }

            // Both access checks run before the checkout request, so an archived or inaccessible
            // document throws without any server call.
            FileHelper.CheckAccess(document.DisplayFilename, portal, translationService);
            CheckWriteAccess();

            // ConfigureAwait(true) resumes on the captured context for the file opening that
            // follows.
            await client.ApiV1PrimeDocumentCheckoutDocumentAsync(new CheckoutDocumentCommand() { DocumentId = (int)document.Id, Computer = Environment.MachineName }, executionParameters.CancellationToken).ConfigureAwait(true);

            string localFilePath = string.Empty;
            // The branch compares the CheckedOutUserId stored in the model with the current user.
            // A different user, including 0, triggers a download through FileService.Get. Equal
            // IDs reuse the local checkout file name.
            if (document.CheckedOutUserId != portal.User.ID)
            {
                localFilePath = await ContainerFactory.GetItem<FileService>(null).Get(document, executionParameters.CancellationToken);
            }
            else
            {
                localFilePath = new FileObject(portal, document.DisplayFilename, document.Guid.ToString()).GetLocalCheckoutFileName();
            }

            FileHelper.OpenDocumentForEdit(localFilePath, portal, document.IsSerialLetter());
        }

        private void CheckWriteAccess()
        {
            // Throws BW2SecurityException with the key "ArchivedDocumentText".
            if (document.IsArchived)
            {
                throw new BW2SecurityException("ArchivedDocumentText");
            }
        }
    }
}
