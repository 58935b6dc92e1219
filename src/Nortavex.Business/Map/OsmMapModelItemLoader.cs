/*
 * Loads the accounts with the given ids and turns each one that has coordinates into a map model
 * item. The last name becomes the name and caption, and the street, house number and address line
 * are joined into the description. Markers at exactly the same position are then moved apart one
 * fixed step at a time, so each one stays visible and clickable.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Map;

namespace Nortavex.Business.Map
{
    public class OsmMapModelItemLoader
    {
        /// <summary>
        /// The step is in degrees of latitude and longitude, applied once per shift.
        /// </summary>
        private static readonly decimal shiftingDistance = 0.00002M;
        private readonly OblaTec.BW2Browser.Portal portal;

        public OsmMapModelItemLoader(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Load the data. Items
        /// </summary>
        public async Task<ICollection<OsmMapModelItem>> LoadItemsAsync(IEnumerable<long> itemIds)
        {
            var ret = new List<OsmMapModelItem>();

            // An empty id list returns an empty list without running a query, which also avoids an
            // empty IN () clause.
            if (!itemIds.Any())
                return ret;

            // get all addresses belong to given account ids
            var sql = "SELECT Account_ID, Account_Latitude, Account_Longitude, Account_LastName, Account_Street, Account_HouseNumber, Account_AddressLine1" + Environment.NewLine +
                      "FROM terpAccounts " + Environment.NewLine +
                      "WHERE Account_ID IN (" + string.Join(",", itemIds) + ")";

            var tAddress = await portal.GetTableAsync(sql);

            var rawData = tAddress
                            .GetTableRows()
                            .Where(row => row["Account_Latitude"] != null && row["Account_Longitude"] != null)
                            .Select(row => new OsmMapModelItem
                            {
                                Id = Convert.ToInt64(row["Account_ID"]),
                                Latitude = Convert.ToDecimal(row["Account_Latitude"]),
                                Longitude = Convert.ToDecimal(row["Account_Longitude"]),
                                Name = row["Account_LastName"]?.ToString(),
                                Caption = row["Account_LastName"]?.ToString(),
                                Description = row["Account_Street"]?.ToString() + " " + row["Account_HouseNumber"]?.ToString() + " " + row["Account_AddressLine1"]?.ToString()
                            }).ToList();

            ShiftCoordinatesOnSameLocation(rawData);

            return rawData;
        }

        /// <summary>
        /// Shifts all items which would be on exact same place
        /// </summary>
        private void ShiftCoordinatesOnSameLocation(ICollection<OsmMapModelItem> rawData)
        {
            var random = new Random();

            // Each item is moved again until no other item has exactly its coordinates, and it is
            // compared against the already shifted positions of the others.
            foreach (var row in rawData)
            {
                // We need to shift items for better data visualization. Each shift moves the point
                // by a fixed distance in a randomly chosen direction on a circle around it
                while (rawData.Where(x => x != row && x.Latitude == row.Latitude && x.Longitude == row.Longitude).Any())
                {
                    // Next(0, 11) returns 0 to 10, so the angle is a multiple of 30 from 0 to 300;
                    // for example, 90 gives sin 1 and cos near 0, which moves the latitude by
                    // 0.00002.
                    var angle = random.Next(0, 11) * 30;
                    row.Latitude += (decimal)Math.Sin(DegreeToRadian(angle)) * shiftingDistance;
                    row.Longitude += (decimal)Math.Cos(DegreeToRadian(angle)) * shiftingDistance;
                }
            }
        }

        /// <summary>
        /// Convert degree to radian.
        /// </summary>
        private double DegreeToRadian(int angle)
        {
            // For example, 180 degrees gives π radians.
            return Math.PI * angle / 180.0;
        }

    }
}
