namespace Nortavex.Business.Location
{
    public enum GeocodingServicePriority : byte
    {
        /// <summary>
        /// Byte-backed; the three values are Manual 5, Default 7 and Migration 10.
        /// </summary>
        Manual = 5,    // when manual geocoding requested by the user
        Default = 7,   // when a new address created
        Migration = 10 // used during migration when existing address will be geocoded
    }
}
