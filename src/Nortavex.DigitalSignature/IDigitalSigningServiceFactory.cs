/*
 * Contract for choosing a user's PDF signing service; Startup registers its implementation.
 */
using Nortavex.ObjectModel;

namespace Nortavex.DigitalSignature
{
    public interface IDigitalSigningServiceFactory
    {
        IDigitalSigningService GetDigitalSigningService(ItemUniqueId userId);
    }
}
