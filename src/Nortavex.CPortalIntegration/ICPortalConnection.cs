/*
 * Exposes an API client and whether the connection is configured.
 */
namespace Nortavex.CPortalIntegration
{
    public interface ICPortalConnection
    {
        OpenApiClient Client { get; }
        bool IsConfigured { get; }
    }
}
