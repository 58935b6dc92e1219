/*
 * Creates an email from a document, passing the email object guid as the action key to the shared
 * create base.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateEmailCommand : CreateCommandBase
	{
		public CreateEmailCommand( DocumentOperations operations )
			: base( Activities.Objects.Email.Guid, "Email", "clbmail", operations )
		{
		}

		public CreateEmailCommand( DocumentModel document )
			: base( Activities.Objects.Email.Guid, "Email", "clbmail", document )
		{
		}
	}
}
