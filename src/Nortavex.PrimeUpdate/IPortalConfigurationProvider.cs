/*
 * Declares an asynchronous fetch of portal configuration info for a given URL.
 */
using System.Threading.Tasks;

namespace Nortavex.PrimeUpdate
{
    public interface IPortalConfigurationProvider
    {
        Task<PortalConfigurationInfo> GetPortalConfiguration(string url);
    }
}
