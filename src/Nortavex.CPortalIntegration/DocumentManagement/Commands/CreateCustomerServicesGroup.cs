/*
 * Declares an enabled group command keyed InsertCustomerServicesGroup, with the help-desk caption
 * and the customer-service icon.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateCustomerServicesGroup : CommandGroup
	{
		public CreateCustomerServicesGroup()
			: base( "InsertCustomerServicesGroup", "InsertHelpDesk", "crmcustomerservice" )
		{
		}
	}
}
