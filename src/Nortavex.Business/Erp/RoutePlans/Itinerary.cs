/*
 * Supplies the route-plan base with the two address tables an itinerary map needs. The first holds
 * the start account's address and the second one delivery address per sales document in the plan,
 * in node order.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

using Nortavex.Business.Common;
using Nortavex.Connectivity.Google.Maps;

namespace Nortavex.Business.Erp.RoutePlans
{
	public class Itinerary : RoutePlanBase
	{
		protected override string GetItemodeOrderColumnName()
		{
			return "RoutePlanItem_NodeOrder";
		}

		protected override Table[] GetWaypointsTables()
		{
			// startAccountAddress
			var startAccountSQL = string.Format(
@"SELECT Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID 
                FROM terpAccounts 
                WHERE Account_ID = {0}", Properties["RoutePlan_Start_Account_ID"].ValueAsInt64);

            // documents account addresses
            var documentAccountsSQL = string.Format(
@"SELECT Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID
                 FROM terpRoutesPlansItems
                 INNER JOIN terpSalesDocuments ON [RoutePlanItem_SalesDocument_ID] = SalesDocument_ID
                 INNER JOIN terpAccounts ON COALESCE(SalesDocument_AddressDeliveryNoteTo_Account_ID, SalesDocument_Account_ID) = Account_ID
                 WHERE RoutePlanItem_RoutePlan_ID = {0}
                 ORDER BY RoutePlanItem_NodeOrder", ID);

            // Order matters: the base expects the single-row start table first and the document
            // addresses second.
            return Portal.GetTables(startAccountSQL, documentAccountsSQL);
        }
	}
}
