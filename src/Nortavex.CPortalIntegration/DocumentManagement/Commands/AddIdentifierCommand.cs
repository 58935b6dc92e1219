/*
 * Configures the shared add-multi-item-relation base with the identifiers key and the identifier
 * business-object guids.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class AddIdentifierCommand : AddAdditionalRelationsCommandBase
	{
		public AddIdentifierCommand( DocumentOperations operations )
			: base( operations, "DocumentIdentifiers", Business.Constants.Common.Relations.IdentifiersBOGuids )
		{
		}
	}
}
