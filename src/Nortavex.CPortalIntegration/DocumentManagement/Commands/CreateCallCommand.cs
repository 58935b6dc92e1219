/*
 * Creates a telephone call from a document, using the call object guid as the key. The two
 * constructors differ only in whether a document is attached for Execute.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateCallCommand : CreateCommandBase
	{
		public CreateCallCommand( DocumentOperations operations )
			: base( Activities.Objects.TelephoneCall.Guid, "BusinessObject_bb6f9add-944b-4594-9981-5a297a986902", "clbtaskscall", operations )
		{
		}

		public CreateCallCommand( DocumentModel document )
			: base( Activities.Objects.TelephoneCall.Guid, "BusinessObject_bb6f9add-944b-4594-9981-5a297a986902", "clbtaskscall", document )
		{
		}
	}
}
