/*
 * Copies a link to the document to the clipboard, handing its unique id to a service resolved from
 * the container. The command needs Edit permission and is hidden when several items are selected.
 * Only the document constructor sets the model that Execute reads.
 */
using System.Threading.Tasks;
using Nortavex.Business.Common;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CopyObjectLinkToClipboard : BaseCommand
	{
		private readonly DocumentModel documentModel;

		public CopyObjectLinkToClipboard( DocumentOperations operations, bool isMultiSelect )
		{
			Key = "CopyObjectLinkToClipboard";
			CaptionKey = "CopyObjectLinkToClipboard";
			PictureKey = "hyperlink";
			Enabled = operations.HasFlag( DocumentOperations.Edit );
			Level = 2;
			if( isMultiSelect )
			{
				VisibilityModes = CommandVisibilityModes.None;
			}
		}

		public CopyObjectLinkToClipboard( DocumentModel document )
			: this( document.Operations, false )
		{
			documentModel = document;
		}

		public override Task Execute( CommandExecutionParameters executionParameters )
        {
		    // The service is resolved on each run, and the returned task is already complete.
		    ContainerFactory.GetItem<ICopyObjectLinkActionService>().CopyLinkToClipboard( documentModel.UniqueId );
		    return Task.CompletedTask;
        }
	}
}
