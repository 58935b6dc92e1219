/*
 * Saves the document through SaveCommand and then closes the hosting view. It reuses SaveCommand's
 * enablement and overrides only its key, caption, picture and visibility.
 */
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SaveAndCloseCommand : SaveCommand
    {
        private readonly IModelHost modelHost;
        public SaveAndCloseCommand(OpenApiClient client, DocumentModel documentModel, IModelHost modelHost)
        : base(client, documentModel)
        {
            this.modelHost = modelHost;
            Key = "SaveAndClose";
            CaptionKey = "SaveAndClose";
            PictureKey = "GenSaveClose";
            VisibilityModes = CommandVisibilityModes.FormToolbar;
        }

        /// <summary>
        /// The host is closed only after the save completes. If the save throws, Close is skipped
        /// and the view stays open.
        /// </summary>
        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            await base.Execute(executionParameters);
            modelHost.Close();
        }
    }
}
