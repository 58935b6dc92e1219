/*
 * Specialises the remove-relations menu for documents, using the DocumentAdditionalRelations key
 * prefix and the additional relation guids that carry a registry value.
 */
using Nortavex.Business;
using Nortavex.Business.Common;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class RemoveAdditionalRelationCommand : RemoveAdditionalRelationsCommandBase
    {
        public RemoveAdditionalRelationCommand(DocumentOperations operations) : base(operations, "DocumentAdditionalRelations",
            Constants.Common.Relations.AdditionalRelationGuidsWithRegistryValue)
        {
        }
    }
}
