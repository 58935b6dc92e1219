/*
 * Creates a note from a document, using the note object guid as the key. Only the document
 * constructor supplies what Execute needs.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateNoteCommand : CreateCommandBase
	{
		public CreateNoteCommand( DocumentOperations operations )
			: base( Activities.Objects.Note.Guid, "BusinessObject_9e4acb02-542a-4531-b2f6-7762b97c9b6a", "clbtasksnote", operations )
		{
		}

		public CreateNoteCommand( DocumentModel document )
			: base( Activities.Objects.Note.Guid, "BusinessObject_9e4acb02-542a-4531-b2f6-7762b97c9b6a", "clbtasksnote", document )
		{
		}
	}
}
