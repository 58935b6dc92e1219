/*
 * Contract that validates an interactive object against a portal.
 */
using OblaTec.BW2Browser;

namespace Nortavex.BW2Client.Extensions
{
    public interface IApplicationContextValidator
    {
        void Validate(IInteractive interactive, Portal portal);
    }
}
