/*
 * Holds the setup and execution shared by commands that create a new item from a document. The key
 * doubles as the action identifier that is handed to the create-item service together with the
 * document's business item. Enabled requires Edit permission. Execute needs the document
 * constructor, because the operations-only one leaves the document unset.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateCommandBase : BaseCommand
	{
		private readonly DocumentModel document;

		public CreateCommandBase( string key, string captionKey, string pictureKey, DocumentOperations operations )
		{
			Key = key;
			CaptionKey = captionKey;
			PictureKey = pictureKey;
			Enabled = operations.HasFlag( DocumentOperations.Edit );
			Level = 2;
		}

		public CreateCommandBase( string key, string captionKey, string pictureKey, DocumentModel document )
			: this( key, captionKey, pictureKey, document.Operations )
		{
			this.document = document;
		}

        public override Task Execute( CommandExecutionParameters executionParameters )
        {
            var createItemActionService = ContainerFactory.GetItem<ICreateItemActionService>();
            createItemActionService.InvokeAction( document.BusinessItem, Key, null, null );
            return Task.CompletedTask;
        }
    }
}
