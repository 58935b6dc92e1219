/*
 * Prints the document without checking it out. The document-model constructor chains to the
 * operations-only one, which sets the key, captions, picture and ViewData enablement. Execute then
 * fetches a copy through the container's FileService and passes its path to
 * FileHelper.PrintDocument.
 */
using OblaTec.BW2Browser;
using System;
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// Prints a local copy of the document. The stored file is never checked out.
    /// </summary>
    public class PrintCommand : BaseCommand
    {
        /// <summary>
        /// Taken from Portal.CurrentInstance when the command is built, not from a constructor
        /// argument.
        /// </summary>
        private readonly Portal portal = Portal.CurrentInstance;

        private readonly DocumentModel document;
        
        public PrintCommand(DocumentOperations documentOperations)
        {
            Key = "Print";
            CaptionKey = "Print";
            PictureKey = "Print";
            Tooltip = "Print";
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        public PrintCommand(DocumentModel document)
            : this(document.Operations)
        {
            this.document = document;
        }

        /// <summary>
        /// PrintDocument runs only after GetCopy completes. If the fetch throws, nothing is
        /// printed.
        /// </summary>
        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            var localCopyFile = await ContainerFactory.GetItem<FileService>(null).GetCopy(document, executionParameters.CancellationToken);
            FileHelper.PrintDocument(localCopyFile, portal, document.IsSerialLetter());
        }
    }
}
