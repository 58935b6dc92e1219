/*
 * Declares the edit submenu group; it passes fixed strings to CommandGroup and adds no behaviour.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class EditCommandGroup : CommandGroup
    {
        public EditCommandGroup() : base("EditMenu", "Edit", "edit")
        {
        }
    }
}
