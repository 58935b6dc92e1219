/*
 * Creates a support request from a document, using the support-request object guid as the key and
 * the customer-service icon. Only the document constructor supplies what Execute needs.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateServiceOrderCommand : CreateCommandBase
	{
		public CreateServiceOrderCommand( DocumentOperations operations )
			: base( CustomerServices.Objects.SupportRequest.Guid, "BusinessObject_7722e5a1-0fec-4dde-9037-94395ca1daf7", "crmcustomerservice",
					operations )
		{
		}

		public CreateServiceOrderCommand( DocumentModel document )
			: base( CustomerServices.Objects.SupportRequest.Guid, "BusinessObject_7722e5a1-0fec-4dde-9037-94395ca1daf7", "crmcustomerservice",
					document )
		{
		}
	}
}
