/*
 * Geocoding request queue: enqueue an address with a priority through a DBScript, dequeue one,
 * remove by id.
 */
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.Location
{
    public interface IGeocodingService
    {
        void EnqueueGeocodingRequest(DBScript dbs, AddressData address, GeocodingServicePriority priority);
        AddressData DequeueGeocodingRequest();
        void RemoveFromQueue(long id);
    }
}
