/*
 * Declares the print menu group with fixed strings and no added behaviour.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class PrintCommandGroup : CommandGroup
    {
        public PrintCommandGroup() : base("PrintMenu", "Print", "print")
        {
        }
    }
}
