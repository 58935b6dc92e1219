/*
 * Sends the document model's editable fields to the server in a single upsert call.
 * SaveAndCloseCommand builds on this command.
 */
using System.Linq;
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SaveCommand : BaseCommand
    {
        private readonly OpenApiClient client;

        private readonly DocumentModel documentModel;

        /// <summary>
        /// Enabled needs the Edit flag, and the command appears only on the form toolbar.
        /// </summary>
        public SaveCommand(OpenApiClient client, DocumentModel documentModel)
        {
            this.client = client;
            this.documentModel = documentModel;
            Key = "Save";
            CaptionKey = "Save";
            PictureKey = "disk";
            Tooltip = "Save";
            Enabled = documentModel.Operations.HasFlag(DocumentOperations.Edit);
            VisibilityModes = CommandVisibilityModes.FormToolbar;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // Id is narrowed from long to int, so IDs must fit in an int. SecurityItems is copied
            // with ToList at call time. SerialLetterStatus is mapped to its ID through
            // DocumentDimensionsHelper and sent as a nullable int.
            await client.ApiV1PrimeDocumentUpsertDocumentAsync(new UpsertDocumentCommand()
            {
                Id = (int)documentModel.Id,
                Name = documentModel.Name,
                Type = documentModel.Type,
                Subject = documentModel.Subject,
                Description = documentModel.Description,
                VersionsAutoSave = documentModel.VersionsAutoSave,
                DocumentVersion = documentModel.DocumentVersion,
                IsInvalid = documentModel.IsInvalid,
                PriorityDimensionId = documentModel.PriorityDimensionId,
                PrivateDimensionId = documentModel.PrivateDimensionId,
                LanguageDimensionId = documentModel.LanguageDimensionId,
                FlagDimensionId = documentModel.FlagDimensionId,
                SecurityItems = documentModel.SecurityItems.ToList(),
                SerialLetterStatusId = (int?)DocumentDimensionsHelper.GetSerialLetterStatusId(documentModel.SerialLetterStatus)
            }, executionParameters.CancellationToken).ConfigureAwait(false);
        }
    }
}
