/*
 * Archives a single document by queuing an ArchiveDocuments job for the current user instead of
 * changing the document directly. The flags-only constructor sets display state: the command is
 * enabled with EditData permission and hidden from every area when the document is already
 * archived. The document-and-portal constructor adds the values that Execute reads.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Global;
using System.Collections.Specialized;
using System;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class ArchiveCommand : BaseCommand
	{
		private readonly DocumentModel document;
		private readonly Portal portal;

		public ArchiveCommand( DocumentOperations documentOperations, bool isArchived )
		{
			Key = "ArchiveDocument";
			CaptionKey = "ArchiveDocumentsAction";
			PictureKey = "admarchivedocument";
			Enabled = documentOperations.HasFlag( DocumentOperations.EditData );
			if( isArchived )
			{
				VisibilityModes = CommandVisibilityModes.None;
			}
			Level = 2;
		}

		public ArchiveCommand( DocumentModel document, Portal portal )
			: this( document.Operations, document.IsArchived )
		{
			this.document = document;
			this.portal = portal;
		}

		public override async Task Execute( CommandExecutionParameters executionParameters )
		{
			// The job is only written to the script, and nothing reaches the database until
			// ExecuteAsync runs. The using block disposes the script after it runs or if it fails.
			using( var dbs = portal.CreateTransactionalDBScript() )
			{
				var parameters = new NameValueCollection
								 {
									{ "DocumentIDs", document.Id.ToString() },
									{ "UserID", portal.User.ID.ToString() },
									{ "Action", "archive" }
								 };

				// A new guid names each queued job, so repeated runs queue separate jobs.
				Guid JobGuid = Guid.NewGuid();
				JobEngine.AddJobToDBScript( dbs, "ArchiveDocuments", JobGuid.ToString(), parameters );
				await dbs.ExecuteAsync( executionParameters.CancellationToken );
			}
		}
	}
}
