/*
 * Declares the document identifiers menu group; it only passes fixed strings to CommandGroup and
 * adds nothing else.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class IdentifierCommandGroup : CommandGroup
    {
        public IdentifierCommandGroup() : base("DocumentIdentifiers", "Identifiers", "admidentifier")
        {
        }
    }
}
