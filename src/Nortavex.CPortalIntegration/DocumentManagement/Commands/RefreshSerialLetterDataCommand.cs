/*
 * Regenerates a document's serial-letter data from its locally checked-out file and stores the
 * result in the document's business item. The command is enabled with EditData permission. It is
 * shown only when the serial-letter status is Manual and the current user is the user who checked
 * the document out. Execute clears the stored data, asks the service to refresh it, then assigns
 * the returned data to the same property.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using Nortavex.CPortalIntegration.DocumentManagement.Services;
using Nortavex.Business.CRM.Documents;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class RefreshSerialLetterDataCommand : BaseCommand
	{
		private readonly DocumentModel documentModel;
		private readonly Portal portal;

		public RefreshSerialLetterDataCommand( DocumentOperations documentOperations, SerialLetterStatus serialLetterStatus, long currentUserId, long checkedOutUserId )
		{
			Key = "RefreshSerialLetterData";
			PictureKey = "refresh";
			CaptionKey = "RefreshSerialLetter";
			Enabled = documentOperations.HasFlag( DocumentOperations.EditData );
			// Example: status Manual with current user 7 and checked-out user 7 stays visible.
			// User 7 against user 9, or any status other than Manual, hides the command.
			if( serialLetterStatus != SerialLetterStatus.Manual || currentUserId != checkedOutUserId )
			{
				VisibilityModes = CommandVisibilityModes.None;
			}
			Level = 2;
		}

		public RefreshSerialLetterDataCommand( DocumentModel document, Portal portal )
			: this( document.Operations, document.SerialLetterStatus, portal.User.ID, document.CheckedOutUserId )
		{
			documentModel = document;
			this.portal = portal;
		}

		public override async Task Execute( CommandExecutionParameters executionParameters )
		{
			var fileObject = new FileObject( portal, documentModel.DisplayFilename, documentModel.Guid.ToString() );
			// The property is kept in a local so that the result can be assigned after the await.
			var documentDataProperty = documentModel.BusinessItem.Properties["Document_SerialLetter_Data"];
            // The old data is cleared before the refresh, so if the service call throws, the
            // property is left null.
            documentModel.BusinessItem.Properties["Document_SerialLetter_Data"].Value = null;

            var data = await ContainerFactory.GetItem<ISerialLetterDocumentService>()
                                             .RefreshSerialLetterDataAsync( documentModel.Id, fileObject.GetLocalCheckoutFileName() )
                                             .ConfigureAwait( false );

			documentDataProperty.Value = data;
		}
	}
}
