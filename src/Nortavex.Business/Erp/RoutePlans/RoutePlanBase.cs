/*
 * Shared base for route-plan forms. It adds node-ordering actions to the items grid, caps the
 * number of items, and opens the route in Google Maps. Subclasses supply the order column name and
 * the two address tables. ShowOnGoogleMap makes the start address from the first table's single
 * row, the waypoints from every row of the second table except the last, and the end address from
 * that last row. It passes them to the maps route provider and starts the resulting URI.
 */
using System.Collections.Generic;
using System.Diagnostics;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;

using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.Business.Common;
using Nortavex.Connectivity.Google.Maps;

namespace Nortavex.Business.Erp.RoutePlans
{
	public abstract class RoutePlanBase : BusinessSuiteBase
	{
        protected override void OnLayout()
        {
            base.OnLayout();

            TreeGrid grid = (TreeGrid) Host["TGItems"];
            grid.AddNodeOrderActions(new NodeOrderInfo(this.GetItemodeOrderColumnName()));
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            if ((sender.Name ?? "") == "TGItems")
            {
                TreeGrid tg = (TreeGrid) sender;

                if ((e.Name ?? "") == "MenuItem.NewItem")
                {
                    // The plan is saved before a new item is added so that the item's parent has a
                    // non-zero ID to copy. If the save fails, the event is marked handled and no
                    // item is added.
                    if (!Save())
                    {
                        e.Handled = true;
                        return;
                    }

                    // More than 9 rows means 10 already exist, so an eleventh is refused with an
                    // exception.
                    if (tg.InnerTable.RowCount > 9)
                    {
                        throw new LocalizableException("GoogleMapWaypointsLimitExceeded", "The maximum number of documents for map route exceeded. The number is limited to 10.");
                    }
                }
            }

            base.OnControlEvent(sender, e);
        }

        protected abstract string GetItemodeOrderColumnName();

        protected abstract Table[] GetWaypointsTables();

        [CallableAction(CallableActionMode.None)]
        public void ShowOnGoogleMap()
        {
            var documentAccountsTables = GetWaypointsTables();
            // Exactly one start row and at least one document row are required; otherwise the
            // method returns without opening anything.
            if (documentAccountsTables == null || documentAccountsTables.Length != 2 
                || documentAccountsTables[0] == null || documentAccountsTables[0].RowCount != 1 
                || documentAccountsTables[1] == null || documentAccountsTables[1].RowCount < 1)
            {
                return;
            }

            // rebuild start account address
            var startPostalAddress = new PostalAddress
            {
                Street = documentAccountsTables[0].GetValueAsString(0, "Account_Street"),
                HouseNumber = documentAccountsTables[0].GetValueAsString(0, "Account_HouseNumber"),
                City = documentAccountsTables[0].GetValueAsString(0, "Account_City")
            };

            // rebuild way point addresses
            var waypointsTable = documentAccountsTables[1];
            List<PostalAddress> waypointsPostalAddresses = new List<PostalAddress>();
            
            // The last document row is left for the end address. For example, 3 rows give
            // waypoints from rows 0 and 1 and the end from row 2, while a single row gives no
            // waypoints.
            for (int i = 0; i < waypointsTable.RowCount - 1; ++i)
            {
                var waypointAddress = new PostalAddress()
                {
                    Street = waypointsTable.GetValueAsString(i, "Account_Street"),
                    HouseNumber = waypointsTable.GetValueAsString(i, "Account_HouseNumber"),
                    City = waypointsTable.GetValueAsString(i, "Account_City"),
                 };
                waypointsPostalAddresses.Add(waypointAddress);
            }

            // rebuild end account address
            var endPostalAddress = new PostalAddress
            {
                Street = waypointsTable.GetValueAsString(waypointsTable.RowCount - 1, "Account_Street"),
                HouseNumber = waypointsTable.GetValueAsString(waypointsTable.RowCount - 1, "Account_HouseNumber"),
                City = waypointsTable.GetValueAsString(waypointsTable.RowCount - 1, "Account_City"),
            };

            // show on google maps
            var routeProvider = new GoogleMapsRouteProvider();
            var googleMapsUri = routeProvider.GetGoogleMapsUri(startPostalAddress, endPostalAddress, waypointsPostalAddresses);

            // Process.Start hands the URI to the default handler on the machine running this code.
            Process.Start(googleMapsUri);
        }

	}
}
