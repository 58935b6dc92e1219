/*
 * Declares a group command whose key matches the key prefix of the additional-relation command.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	internal class AdditionalRelationCommandGroup : CommandGroup
	{
		public AdditionalRelationCommandGroup()
			: base( "DocumentAdditionalRelations", "AdditionalRelations", "genotherrelations" )
		{
		}
	}
}
