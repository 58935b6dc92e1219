/*
 * Replaces a document's content with a file the user picks from disk. The constructors set
 * enablement and visibility from the document's state. Execute shows a single-file open dialog and
 * passes the chosen path to ReplaceDocumentService together with a FileObject built from the
 * document's display name and Guid.
 */
using OblaTec.BW2Browser;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class ReplaceDocumentFromFileSystemCommand : BaseCommand
    {
        private readonly ITranslationService translationService;
        private readonly DocumentModel document;
        protected readonly Portal portal;
        protected readonly OpenApiClient client;
        /// <summary>
        /// Enabled needs EditData. The command is hidden when any of these holds: a non-zero lock
        /// user, an attachment, or an archived document. The document-based constructor passes
        /// CheckedOutUserId as lockUserId, so a checked-out document hides the command.
        /// </summary>
        public ReplaceDocumentFromFileSystemCommand(DocumentOperations documentOperations, long lockUserId, bool isAttachment, bool isArchived)
        {
            Key = "ReplaceDocumentFromFileSystem";
            CaptionKey = "ReplaceDocumentfromfilesystem";
            PictureKey = "ClbDocumentReplace";
            Tooltip = null;
            Enabled = documentOperations.HasFlag(DocumentOperations.EditData);

            if (lockUserId != 0 || isAttachment || isArchived)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }
            Level = 2;
        }

        /// <summary>
        /// This is the constructor that sets the fields and the translation service Execute needs.
        /// </summary>
        public ReplaceDocumentFromFileSystemCommand(DocumentModel document, OpenApiClient openApiClient, Portal portal)
            : this(document.Operations, document.CheckedOutUserId, document.IsAttachment, document.IsArchived)
        {
            this.portal = portal;
            this.client = openApiClient;
            this.document = document;
            this.translationService = ContainerFactory.GetItem<ITranslationService>(null);
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // The title is the translated "BrowseFor" text followed by the current caption of the
            // business object info stored under the given key. The dialog accepts one existing
            // file of any type and resolves shortcuts to their target.
            var fileDialog = new OpenFileDialog()
            {
                Title = translationService.GetTranslationByKey("BrowseFor") + " " + portal.ConfigurationInfo.BusinessObjectInfos["d7cd96a8-bd8c-484f-a0ea-35bd005f9ab8"].CurrentCaption,
                DereferenceLinks = true,
                CheckFileExists = true,
                Multiselect = false,
                Filter = "*.*|*"
            };

            // Cancelling the dialog ends Execute without any change.
            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                var fileObject = new FileObject(portal, document.DisplayFilename, document.Guid.ToString());

                await new ReplaceDocumentService(portal, client).ReplaceDocument(fileDialog.FileName, document.Id, fileObject, executionParameters.CancellationToken).ConfigureAwait(false);
            }
        }
    }
}
