/*
 * Removes a document from the user's favorites through the OpenApiClient, keyed by the document
 * id. It is enabled by the View operation.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class RemoveFromFaviritesCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly OpenApiClient client;

        public RemoveFromFaviritesCommand(DocumentOperations operations)
        {
            Key = "RemoveFromFavorites";
            PictureKey = "genfavouritesremove";
            CaptionKey = "RemoveFromFavorites";
            Enabled = operations.HasFlag(DocumentOperations.View);
            Level = 2;
        }

        /// <summary>
        /// Execute depends on the client and document from this constructor.
        /// </summary>
        public RemoveFromFaviritesCommand(OpenApiClient client, DocumentModel document) : this(document.Operations)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // The request carries only the id, narrowed to int.
            await client.ApiV1FavoriteRemoveAsync(new RemoveFavoriteCommand() { ItemId = (int)document.Id }, executionParameters.CancellationToken);
        }
    }
}
