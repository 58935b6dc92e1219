/*
 * Adds a document to the user's favorites through the API client and is enabled exactly when the
 * document grants View permission. The operations-only constructor sets only display state and
 * leaves the client and document unset, so Execute needs an instance built with both.
 */
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class AddToFavoritesCommand : BaseCommand
	{
		private readonly DocumentModel document;
		private readonly OpenApiClient client;

		public AddToFavoritesCommand( DocumentOperations operations )
		{
			Key = "AddToFavorites";
			CaptionKey = "AddToFavorites";
			PictureKey = "GenFavourites";
			Level = 2;
			Enabled = operations.HasFlag( DocumentOperations.View );
		}

		public AddToFavoritesCommand( OpenApiClient client, DocumentModel document )
			: this( document.Operations )
		{
			this.client = client;
			this.document = document;
		}

		public override async Task Execute( CommandExecutionParameters executionParameters )
		{
			// The version comes from the Item_Version property, and the long id is narrowed to int
			// for the request.
			await client.ApiV1FavoriteAddAsync(
				new AddFavoriteCommand { ItemId = (int)document.Id, ItemVersion = document.BusinessItem.Properties["Item_Version"].ValueAsInt32 },
				executionParameters.CancellationToken );
		}
	}
}
