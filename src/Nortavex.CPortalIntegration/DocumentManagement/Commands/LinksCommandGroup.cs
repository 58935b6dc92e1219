/*
 * Declares the links menu group; it passes fixed strings to CommandGroup and adds no behaviour.
 */
using Nortavex.Business;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class LinksCommandGroup : CommandGroup
    {
        public LinksCommandGroup() : base("businessitemlinks", "Links", "Hyperlink")
        {
        }
    }
}
