/*
 * Restores an archived document by queuing an "ArchiveDocuments" job with the action "restore".
 * The job is added to a transactional DB script and committed when the script executes. Execute
 * itself performs no restore work.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.JobEngine;
using System;
using System.Collections.Specialized;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class RestoreFromArchiveCommand : BaseCommand
    {
        private readonly DocumentModel document;

        private readonly Portal portal;
        /// <summary>
        /// Enabled needs EditData. The command is visible only for archived documents.
        /// </summary>
        public RestoreFromArchiveCommand(DocumentOperations documentOperations, bool isArchived)
        {
            Key = "RestoreDocumentFromArchive";
            CaptionKey = "RestoreFromArchive";
            PictureKey = "admarchivedocumentrestore";
            Enabled = documentOperations.HasFlag(DocumentOperations.EditData);

            if (!isArchived)
            {
                VisibilityModes = CommandVisibilityModes.None;
            }

            Level = 2;
        }

        public RestoreFromArchiveCommand(DocumentModel document, Portal portal)
            : this(document.Operations, document.IsArchived)
        {
            this.document = document;
            this.portal = portal;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            using (DBScript dbs = portal.CreateTransactionalDBScript())
            {
                // The job receives the document ID, the document's BOID, the current user's ID and
                // the action name, all as strings.
                NameValueCollection jobParameters = new NameValueCollection
                {
                    { "ItemID", document.Id.ToString() },
                    { "ItemBOID", document.UniqueId.Boid.ToString() },
                    { "UserID", portal.User.ID.ToString() },
                    { "Action", "restore" }
                };

                // Each call adds the job under a fresh Guid string, so repeated clicks queue
                // separate jobs. Nothing is stored until ExecuteAsync runs. The using block then
                // disposes the script.
                JobEngine.AddJobToDBScript(dbs, "ArchiveDocuments", Guid.NewGuid().ToString(), jobParameters, 0, "");
                await dbs.ExecuteAsync(executionParameters.CancellationToken);
            }
        }
    }
}
