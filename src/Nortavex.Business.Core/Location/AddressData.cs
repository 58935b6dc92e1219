/*
 * Pairs a postal address with the unique id of the item it belongs to; GeocodingService queues and
 * returns it, and the geocoding provider builds its search query from Address.
 */
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Newtonsoft.Json;
using System.Device.Location;
using System.Net.Http;
using Nortavex.Business.Common;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Location
{
    public class AddressData
    {
        public PostalAddress Address { get; set; }
        public ItemUniqueId Id { get; set; }

        /// <summary>
        /// Leaves Address null, so ToString throws until Address is set.
        /// </summary>
        public AddressData()
        {

        }

        public AddressData(PostalAddress address, ItemUniqueId id)
        {
            Address = address;
            Id = id;
        }

        public override string ToString()
        {
            return Address.ToString();
        }
    }
}
