/*
 * Supplies the identifier relation GUIDs to the shared remove-items menu, whose child actions and
 * Edit-based enabling come from the base.
 */
using Nortavex.Business;
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// Removes identifier relations of the document.
    /// </summary>
    public class RemoveIdentifierCommand : RemoveAdditionalRelationsCommandBase
    {
        /// <summary>
        /// Yields the command key "DocumentIdentifiers:RemoveMultiItemRelation".
        /// </summary>
        public RemoveIdentifierCommand(DocumentOperations operations) : base(operations, "DocumentIdentifiers", Constants.Common.Relations.IdentifiersBOGuids)
        {

        }
    }
}
