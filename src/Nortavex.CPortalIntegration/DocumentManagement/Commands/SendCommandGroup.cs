/*
 * Declares the send-email menu group; it passes fixed strings to CommandGroup and adds no
 * behaviour.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SendCommandGroup : CommandGroup
    {
        public SendCommandGroup() : base("SendMenu", "SendEmail", "ClbMailSend")
        {
        }
    }
}
