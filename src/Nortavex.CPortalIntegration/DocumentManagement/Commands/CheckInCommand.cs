/*
 * Builds the check-in menu command for a document and, when run, passes the document to
 * FileService to check it back in. The first constructor sets visibility and enabled state from
 * raw values. The second takes those values from a DocumentModel and keeps the document for
 * Execute.
 */
using System;
using System.Threading.Tasks;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class CheckInCommand : BaseCommand
    {
        private readonly DocumentModel document;

        public CheckInCommand(DocumentOperations documentOperations, long currentUserId, long checkedOutUserId)
        {
            Key = "CheckIn";
            CaptionKey = "CheckIn";
            PictureKey = "clbdocumentscheckin";
            this.Level = 2;

            // A zero checked-out user id hides the command.
            if (checkedOutUserId == 0)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            // Only the user holding the checkout, and only with EditData, may check in. For
            // example, user 7 on a document checked out by 7 is enabled, but checked out by 9 is
            // disabled.
            Enabled = documentOperations.HasFlag(DocumentOperations.EditData) && (currentUserId == checkedOutUserId);
        }

        public CheckInCommand(DocumentModel document, long currentUserId) : this(document.Operations, currentUserId, document.CheckedOutUserId)
        {
            this.document = document;
        }

        /// <summary>
        /// Execute the Command
        /// </summary>
        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            await ContainerFactory.GetItem<FileService>().CheckIn(document, executionParameters.CancellationToken).ConfigureAwait(false);
        }
    }
}
