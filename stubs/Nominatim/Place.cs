// Stand-in for the Nominatim geocoding service (no such service can be had here): one place the
// stand-in knows, with its coordinates.
namespace NominatimStandIn
{
    public class Place
    {
        public string Street;
        public string City;
        public string Country;
        public double Latitude;
        public double Longitude;
    }
}
