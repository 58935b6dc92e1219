/*
 * Creates a change request from a document, using the change-request object guid as the key. Only
 * the constructor that takes a document supplies what Execute needs.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateChangeCommand : CreateCommandBase
	{
		public CreateChangeCommand( DocumentOperations operations )
			: base( CustomerServices.Objects.ChangeRequest.Guid, "BusinessObject_4906755f-bfc7-4939-b2bd-693d6535fc36",
					"crmcustomerserviceChangeRequest", operations )
		{
		}

		public CreateChangeCommand( DocumentModel document )
			: base( CustomerServices.Objects.ChangeRequest.Guid, "BusinessObject_4906755f-bfc7-4939-b2bd-693d6535fc36",
					"crmcustomerserviceChangeRequest", document )
		{
		}
	}
}
