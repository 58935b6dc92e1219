/*
 * Opens a document for viewing in three steps: an access check on the display file name, fetching
 * a copy through the container's FileService, and FileHelper.OpenDocumentForView on that copy. The
 * model constructor adds the portal, the document and a translation service, and the translation
 * service is passed to CheckAccess.
 */
using OblaTec.BW2Browser;
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// Opens a read-only local copy for viewing. Unlike Edit, it does not check the document out.
    /// </summary>
    public class ShowFileContentCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly Portal portal;
        private readonly ITranslationService translationService;

        public ShowFileContentCommand(DocumentOperations documentOperations)
        {
            Key = "ViewDocument";
            CaptionKey = "FileOpenCopy";
            PictureKey = "genpreview";
            Tooltip = "FileOpenCopy";
            VisibilityModes = CommandVisibilityModes.FormActions | CommandVisibilityModes.FormToolbar | CommandVisibilityModes.ContextMenu | CommandVisibilityModes.Ribbon;
            // Needs ViewData only, like Print and Save As, which also work on a local copy.
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        public ShowFileContentCommand(Portal portal, DocumentModel document)
            : this(document.Operations)
        {
            this.portal = portal;
            this.document = document;
            this.translationService = ContainerFactory.GetItem<ITranslationService>(null);
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // If CheckAccess throws, the command stops here and no copy is fetched.
            FileHelper.CheckAccess(document.DisplayFilename, portal, translationService);

            var localCopyFile = await ContainerFactory.GetItem<FileService>(null).GetCopy(document, executionParameters.CancellationToken);
            // The document's serial-letter flag is passed along with the copy's path.
            FileHelper.OpenDocumentForView(localCopyFile, portal, document.IsSerialLetter());
        }
    }
}
