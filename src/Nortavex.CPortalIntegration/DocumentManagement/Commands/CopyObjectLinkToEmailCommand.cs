/*
 * Starts an email containing a link to the document by handing its unique id to the link service.
 * As with the clipboard command, Edit permission enables it and multi-selection hides it. Execute
 * depends on the document constructor having set the model.
 */
using System.Threading.Tasks;
using Nortavex.Business.Common;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CopyObjectLinkToEmailCommand : BaseCommand
	{
		private readonly DocumentModel documentModel;

		public CopyObjectLinkToEmailCommand( DocumentOperations operations, bool isMultiSelect )
		{
			Key = "CopyObjectLinkToEmail";
			CaptionKey = "CopyObjectLinkToEmail";
			PictureKey = "GenLinkSend";
			Level = 2;
			Enabled = operations.HasFlag( DocumentOperations.Edit );
			if( isMultiSelect )
			{
				VisibilityModes = CommandVisibilityModes.None;
			}
		}

		public CopyObjectLinkToEmailCommand( DocumentModel document )
			: this( document.Operations, false )
		{
			documentModel = document;
		}

        public override Task Execute( CommandExecutionParameters executionParameters )
        {
            var copyObjectLinkActionService = ContainerFactory.GetItem<ICopyObjectLinkActionService>();
            // The work finishes synchronously before the completed task is returned.
            copyObjectLinkActionService.CreateLinkEmail( documentModel.UniqueId );
            return Task.CompletedTask;
        }
    }
}
