/*
 * Permanently deletes a document by its id through the API client's delete-forever call. By
 * default the command is hidden from every area, and it is enabled exactly when the document
 * grants Delete permission. Execute needs the client-and-document constructor.
 */
using System.Threading.Tasks;
using OblaTec.BW2Global;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class DeleteFromRecycleBinCommand : BaseCommand
	{
		private readonly DocumentModel document;
		private readonly OpenApiClient client;

		public DeleteFromRecycleBinCommand( DocumentOperations documentOperations )
		{
			Key = "Delete";
			CaptionKey = "Delete";
			PictureKey = "delete";
			VisibilityModes = CommandVisibilityModes.None;
			Enabled = documentOperations.HasFlag( DocumentOperations.Delete );
		}

		public DeleteFromRecycleBinCommand( OpenApiClient client, DocumentModel document )
			: this( document.Operations )
		{
			this.client = client;
			this.document = document;
		}

		public override async Task Execute( CommandExecutionParameters executionParameters )
		{
			// Enabled is checked again here, so a caller that invokes Execute directly without
			// Delete permission gets a security exception and no API call is made.
			if( !Enabled )
			{
				throw new BW2SecurityException( "No Delete Permission" );
			}

			await client.ApiV1PrimeDocumentDeleteForeverAsync(
				new DeleteDocumentForeverCommand { DocumentId = (int)document.Id },
				executionParameters.CancellationToken )
				.ConfigureAwait( false );
		}
	}
}
