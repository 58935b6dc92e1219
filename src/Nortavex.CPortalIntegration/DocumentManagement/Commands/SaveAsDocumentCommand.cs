/*
 * Saves an attachment as a new standalone document, copying its metadata, and then opens the new
 * document's form. It appears only for attachments that are not archived and needs View to be
 * enabled. Execute fetches the file through FileService, fills CreateDocumentParameters from the
 * attachment and the given user, and saves through IDocumentService. It then shows the result.
 */
using System;
using System.Threading.Tasks;
using Nortavex.Business;
using Nortavex.Business.CRM.Documents;
using Nortavex.CPortalIntegration.DocumentManagement.Services;
using OblaTec.BW2Browser;


namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SaveAsDocumentCommand : BaseCommand
    {
        private readonly DocumentModel document;
        /// <summary>
        /// Becomes the OwnerId of the new document.
        /// </summary>
        private readonly long userId;


        public SaveAsDocumentCommand(DocumentOperations operations, bool isAttachment, bool isArchived)
        {
            Key = "savetoarchive";
            CaptionKey = "SaveToArchive";
            PictureKey = "ClbDocumentSaveAs";
            Enabled = (operations.HasFlag(DocumentOperations.View));
            // For example, an archived attachment or any non-attachment hides the command.
            if (isAttachment == false || isArchived)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            this.Level = 2;
        }

        public SaveAsDocumentCommand(DocumentModel document, long userId) : this(document.Operations, document.IsAttachment, document.IsArchived)
        {
            this.document = document;
            this.userId = userId;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            var filePath = await ContainerFactory.GetItem<FileService>().Get(document, executionParameters.CancellationToken);
            // FileInfo splits the fetched path into the full path and the bare file name, which is
            // used as the display name.
            var file = new System.IO.FileInfo(filePath);
            var createDocumentParameters = new CreateDocumentParameters
            {
                SourceFileFullPath = file.FullName,
                SourceFileDisplayName = file.Name,
                Name = document.Name,
                Type = document.Type,
                DocumentVersion = document.DocumentVersion,
                Subject = document.Subject,
                Description = document.Description,
                IsInvalid = document.IsInvalid,
                VersionsAutoSave = document.VersionsAutoSave,
                FlagDimensionId = document.FlagDimensionId,
                PriorityDimensionId = document.PriorityDimensionId,
                LanguageDimensionId = document.LanguageDimensionId,
                SerialLetterStatusId = DocumentDimensionsHelper.GetSerialLetterStatusId(document.SerialLetterStatus),
                OwnerId = userId
            };
            // The attachment's UniqueId is passed alongside the parameters. ConfigureAwait(true)
            // keeps the continuation on the captured context, where the new form is then shown.
            var itemUniqueId = await ContainerFactory.GetItem<IDocumentService>()
                .SaveAttachmentAsDocumentAsync(createDocumentParameters, document.UniqueId).ConfigureAwait(true);
            // The form is opened for the Id carried by the returned unique id.
            ContainerFactory.GetItem<IControlDataProviderFactory>()
                .GetControlDataProvider(Constants.DocumentManagement.Objects.Document.Guid, itemUniqueId.Id).ShowForm(false);
        }
    }
}
