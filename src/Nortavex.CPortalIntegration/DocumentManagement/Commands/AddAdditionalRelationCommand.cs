/*
 * Passes the additional-relations key and the registry-backed relation guid set to the shared
 * add-multi-item-relation base command.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class AddAdditionalRelationCommand : AddAdditionalRelationsCommandBase
	{
		public AddAdditionalRelationCommand( DocumentOperations operations )
			: base( operations, "DocumentAdditionalRelations", Business.Constants.Common.Relations.AdditionalRelationGuidsWithRegistryValue )
		{
		}
	}
}
