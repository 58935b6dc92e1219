/*
 * Digitally signs a PDF document and uploads the signed file as the document's new content. The
 * constructors decide when the command is enabled and shown, and Execute fetches a local copy,
 * signs it into a second file under the portal's temp folder, and hands that file to
 * ReplaceDocumentService. Errors raised inside the workflow go to the IInteractive exception
 * handler instead of reaching the caller. Both local files are deleted afterwards, and the
 * long-term-action callbacks are paired so the host's busy state always ends once it has begun.
 */
using System;
using System.IO;
using System.Threading.Tasks;

using Nortavex.CPortalIntegration.DocumentManagement.Services;
using Nortavex.Utils;

using OblaTec.BW2Browser;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class DigitallySignPdfCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly Portal portal;
        private readonly OpenApiClient client;

        /// <summary>
        /// Enabled needs the EditData flag. The command is hidden for archived documents and for
        /// any type other than ".pdf". The comparison ignores case, so ".PDF" keeps it visible.
        /// </summary>
        public DigitallySignPdfCommand(DocumentOperations documentOperations, bool isArchived, string documentType)
        {
            Key = "DigitallySignPdf";
            CaptionKey = "DigitallySign";
            PictureKey = "gendigitalsignature";
            Enabled = documentOperations.HasFlag(DocumentOperations.EditData);
            if (!".pdf".Equals(documentType, StringComparison.InvariantCultureIgnoreCase) || isArchived)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }
            Level = 2;
        }

        /// <summary>
        /// Only this constructor fills the document, portal and client fields that Execute relies
        /// on.
        /// </summary>
        public DigitallySignPdfCommand(DocumentModel document, OpenApiClient client, Portal portal)
            : this(document.Operations, document.IsArchived, document.Type)
        {
            this.document = document;
            this.portal = portal;
            this.client = client;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // This check runs before the try block, so a non-PDF throws to the caller without
            // reaching OnLongTermActionStarted or the exception handler.
            if (!document.Type.Equals(".pdf", StringComparison.InvariantCultureIgnoreCase))
            {
                throw new InvalidOperationException("Digital signature is supported only for .pdf files");
            }

            // These start empty so that the finally block can skip deletion when the failure
            // happened before either path was assigned.
            string localPdfFilePath=string.Empty;
            string localCopyPdfFilePath = string.Empty;
            try
            {
                executionParameters.OnLongTermActionStarted?.Invoke();

                FileService fileService = ContainerFactory.GetItem<FileService>(null);
                
                var fileObject = new FileObject(portal, document.DisplayFilename, document.Guid.ToString());

                var localCopyFile = await fileService.GetCopy(document, executionParameters.CancellationToken);
                // The signed output keeps the copy's base name but always gets a ".pdf" extension
                // and lives in portal.TempPath. For example, a copy named "abc.tmp" gives
                // "<TempPath>/abc.pdf".
                localPdfFilePath = Path.Combine(portal.TempPath, Path.GetFileNameWithoutExtension(localCopyFile) + ".pdf");
                localCopyPdfFilePath = fileObject.GetLocalCopyFullPath();

                // The read-only flag is cleared because File.Delete throws on read-only files, and
                // the finally block must be able to delete this copy.
                if (File.Exists(localCopyPdfFilePath))
                {
                    FileInfo fileInfo = new FileInfo(localCopyPdfFilePath);
                    if ((fileInfo.Attributes & FileAttributes.ReadOnly) != 0)
                    {
                        fileInfo.Attributes &= ~FileAttributes.ReadOnly;
                    }
                }

                executionParameters.OnProgressChanged?.Invoke(new ProgressEventArgs(20, string.Empty));

                if (!localPdfFilePath.IsEmpty())
                {
                    // Signing reads localCopyPdfFilePath and writes the signed result to
                    // localPdfFilePath, using the signing service for the current user's UniqueId.
                    ContainerFactory.GetItem<Nortavex.DigitalSignature.IDigitalSigningServiceFactory>(null).GetDigitalSigningService(portal.User.UniqueId).SignPDF(localCopyPdfFilePath, localPdfFilePath);

                    executionParameters.OnProgressChanged?.Invoke(new ProgressEventArgs(60, string.Empty));

                    // Progress goes 20 after the copy is ready, then 60 after signing, then the
                    // upload runs.
                    await new ReplaceDocumentService(portal, client).ReplaceDocument(localPdfFilePath, document.Id, fileObject, executionParameters.CancellationToken).ConfigureAwait(false);
                }
            }
            catch (Exception ex)
            {
                ContainerFactory.GetItem<IInteractive>(null).OnException(ex, null);
            }
            finally
            {
                // The finally blocks are nested because DeleteTemporaryFile rethrows. Nesting
                // ensures that a failure deleting the first file does not stop deletion of the
                // second file or the OnLongTermActionFinished call.
                try
                {
                    DeleteTemporaryFile(localPdfFilePath);
                }
                finally
                {
                    try
                    {
                        DeleteTemporaryFile(localCopyPdfFilePath);
                    }
                    finally
                    {
                        executionParameters.OnLongTermActionFinished?.Invoke();
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing for an empty path. A failed delete is logged to the portal trace and then
        /// rethrown.
        /// </summary>
        private void DeleteTemporaryFile(string filePath)
        {
            if (!filePath.IsEmpty())
            {
                try
                {
                    File.Delete(filePath);
                }
                catch (Exception ex)
                {
                    portal.Trace.Log(ex, "Failed to delete temporary pdf file", null);
                    throw;
                }
            }
        }
    }
}
