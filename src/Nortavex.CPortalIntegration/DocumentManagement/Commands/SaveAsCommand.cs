/*
 * Saves a copy of the document's file to a path the user chooses. Execute asks for a destination,
 * fetches a local copy through FileService, replaces any existing file at the destination, and
 * clears the read-only flag on the result.
 */
using OblaTec.BW2Browser;
using System;
using System.IO;
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SaveAsCommand : BaseCommand
    {
        private readonly DocumentModel documentModel;
        private readonly ITranslationService translationService;
        private readonly FileService fileService;

        /// <summary>
        /// Enabled needs only ViewData, so read-only users can save a copy.
        /// </summary>
        public SaveAsCommand(DocumentOperations documentOperations)
        {
            Key = "SaveCopyAs";
            CaptionKey = "AttachmentSaveCopyAs";
            PictureKey = "clbdocumentsaveas";
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        public SaveAsCommand(DocumentModel documentModel)
            : this(documentModel.Operations)
        {
            this.documentModel = documentModel;
            this.translationService = ContainerFactory.GetItem<ITranslationService>(null);
            this.fileService = ContainerFactory.GetItem<FileService>(null);
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            var destinationFilePath = SaveAsDialog("AttachmentSaveCopyAs", documentModel.DisplayFilename);

            // A null or empty path means the dialog was cancelled, and nothing is fetched or
            // written.
            if (!string.IsNullOrEmpty(destinationFilePath))
            {
                var sourceFilePath = await fileService.GetCopy(documentModel, executionParameters.CancellationToken);

                // File.Copy is called without overwrite and would throw on an existing file, so
                // the old file is deleted first. Its attributes are reset to Normal because
                // File.Delete fails on read-only files.
                if (File.Exists(destinationFilePath))
                {
                    File.SetAttributes(destinationFilePath, FileAttributes.Normal);
                    File.Delete(destinationFilePath);
                }

                File.Copy(sourceFilePath, destinationFilePath);

                // File.Copy carries the source's attributes over, so the read-only flag is cleared
                // to leave a writable copy.
                FileInfo fileInfo = new FileInfo(destinationFilePath);
                fileInfo.Attributes &= ~FileAttributes.ReadOnly;
            }
        }
        /// <summary>
        /// A non-empty title is treated as a translation key and replaced with its translation. An
        /// empty one is passed through unchanged. The return value is the chosen path.
        /// </summary>
        private string SaveAsDialog(string title, string file = "", string path = "")
        {
            if (!string.IsNullOrEmpty(title))
            {
                title = translationService.GetTranslationByKey(title);
            }

            return OblaTec.BW2Browser.Tools.FileDialog.SaveAsDialog(title, file, path, null);
        }
    }
}
