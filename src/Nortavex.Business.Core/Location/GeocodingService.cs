/*
 * Keeps a database-backed queue of geocoding requests in terpGeocodingRequests, each row holding
 * an item's ID, BOID, its address as JSON and a priority. EnqueueGeocodingRequest only adds its
 * statement to a caller's DBScript, so nothing is written until the caller executes that script.
 * DequeueGeocodingRequest reads the row with the lowest priority value without deleting it, and
 * RemoveFromQueue deletes rows by item ID in its own transaction. A consumer has to call
 * RemoveFromQueue after handling a request, or the same row comes back on the next dequeue.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using Newtonsoft.Json;
using Nortavex.Business.Common;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Location
{
    public class GeocodingService : IGeocodingService
    {
        private Portal portal;

        public GeocodingService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Returns null when the queue is empty. Priority sorts ascending, so a smaller value is
        /// served first; the query gives no order among equal priorities.
        /// </summary>
        public AddressData DequeueGeocodingRequest()
        {
            const string sql =
                @"SELECT TOP 1 GeocodingRequest_Item_ID, GeocodingRequest_Item_BOID, GeocodingRequest_Address 
    FROM terpGeocodingRequests 
    ORDER BY GeocodingRequest_Priority ASC ";

            Table table = portal.GetTableNoCacheUpdate(sql);

            if (table.RowCount < 1)
            {
                return null;
            }

            PostalAddress address = JsonConvert.DeserializeObject<PostalAddress>(table.GetValueAsString(0, "GeocodingRequest_Address"));
            // Only item ID and BOID are read back into the ItemUniqueId; no Guid is stored in this
            // table.
            ItemUniqueId itemUniqueId = new ItemUniqueId(table.GetValueAsInt64(0, "GeocodingRequest_Item_ID"), table.GetValueAsInt64(0, "GeocodingRequest_Item_BOID"));

            return new AddressData(address, itemUniqueId);
        }

        /// <summary>
        /// Does nothing when street, city or country name is null or empty; house number is
        /// optional.
        /// </summary>
        public void EnqueueGeocodingRequest(DBScript dbs, AddressData address, GeocodingServicePriority priority)
        {
            if (string.IsNullOrEmpty(address.Address.Street) || string.IsNullOrEmpty(address.Address.City) ||
                string.IsNullOrEmpty(address.Address.CountryName))
            {
                return;
            }

            PostalAddress postalAddress = address.Address;
            // The resolver is built from the names Street, HouseNumber, City and CountryName, the
            // fields the geocoding query is made from.
            var jsonSerializerSettings = new JsonSerializerSettings
            {
                ContractResolver = new JsonSerializePropertiesResolver(nameof(PostalAddress.Street), nameof(PostalAddress.HouseNumber), nameof(PostalAddress.City), nameof(PostalAddress.CountryName))
            };
            string jsonAddress = JsonConvert.SerializeObject(postalAddress, jsonSerializerSettings);
            string sql;

            // With a known item ID the request is upserted: an existing row for that item gets its
            // address and priority replaced, otherwise a row is inserted. The existence check
            // reads with UPDLOCK.
            if (address.Id.Id != 0)
            {
                sql = @"IF EXISTS ( SELECT 1 FROM dbo.terpGeocodingRequests WITH (UPDLOCK) WHERE GeocodingRequest_Item_ID = @1 ) 
           UPDATE terpGeocodingRequests
              SET GeocodingRequest_Address = @3,
                  GeocodingRequest_Priority = @4
            WHERE GeocodingRequest_Item_ID = @1; 
    ELSE  
      INSERT INTO terpGeocodingRequests (GeocodingRequest_Item_ID, GeocodingRequest_Item_BOID, GeocodingRequest_Address, GeocodingRequest_Priority) 
           VALUES (@1, @2, @3, @4)";

                dbs.AddSQL(sql, address.Id.Id, address.Id.Boid, jsonAddress, priority);
                return;
            }

            // Without an item ID the item is looked up by Guid in tbw2Items; if no item has that
            // Guid the SELECT yields no rows and nothing is queued. This branch does not check for
            // an existing request.
            sql = @"INSERT INTO terpGeocodingRequests (GeocodingRequest_Item_ID, GeocodingRequest_Item_BOID, GeocodingRequest_Address, GeocodingRequest_Priority) 
           SELECT Item_ID, Item_Boid, @1, @3 
             FROM tbw2Items 
            WHERE Item_Guid = @2";

            dbs.AddSQL(sql, jsonAddress, address.Id.Guid, priority);
        }

        /// <summary>
        /// Runs at once in its own script with automatic cache update off, and deletes every queued
        /// row for the item ID whatever its priority.
        /// </summary>
        public void RemoveFromQueue(long id)
        {
            using (var dbs = portal.CreateDBScript())
            {
                dbs.AutomaticCacheUpdate = false;
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();
                dbs.AddSQL("DELETE FROM terpGeocodingRequests WHERE GeocodingRequest_Item_ID = @1", id);
                dbs.Execute();
            }
        }
    }
}
