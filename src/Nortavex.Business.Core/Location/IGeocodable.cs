/*
 * Something that accepts a GeoCoordinate through SetCoordinate.
 */
using System.Device.Location;

namespace Nortavex.Business.Location
{
    public interface IGeocodable
    {
        void SetCoordinate(GeoCoordinate coordinate);
    }
}
