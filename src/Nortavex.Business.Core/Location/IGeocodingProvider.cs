/*
 * Asynchronously resolves an address to a GeoCoordinate.
 */
using System.Device.Location;
using System.Threading.Tasks;

namespace Nortavex.Business.Location
{
    public interface IGeocodingProvider
    {
        Task<GeoCoordinate> GetCoordinatesAsync(AddressData address);
    }
}
