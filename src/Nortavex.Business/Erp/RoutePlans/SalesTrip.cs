/*
 * Defines a sales trip route plan by supplying the column that orders its stops and the address
 * rows for its waypoints. The first query reads the start account's address, and the second reads
 * each stop's account address in node order.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.Erp.RoutePlans
{
    public class SalesTrip : RoutePlanBase
    {
        protected override string GetItemodeOrderColumnName()
        {
            return "SalesRoutePlanItem_NodeOrder";
        }

        protected override Table[] GetWaypointsTables()
        {
            var sqlStartItem = $@"SELECT Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID 
                 FROM terpAccounts 
                 WHERE Account_ID = {Properties["SalesRoutePlan_Start_Account_ID"].ValueAsInt64}";

            var sqlPoints = $@"SELECT Account_Street, Account_HouseNumber, Account_City, Account_Country_Dimension_ID
                 FROM terpSalesRoutesPlansItems
                 INNER JOIN terpAccounts ON SalesRoutePlanItem_Account_ID = Account_ID
                 WHERE SalesRoutePlanItem_SalesRoutePlan_ID = {ID}
                 ORDER BY SalesRoutePlanItem_NodeOrder";

            // The tables come back in query order, so the start address is first and the ordered
            // stops follow.
            return OblaTec.BW2Browser.Portal.CurrentInstance.GetTables(sqlStartItem, sqlPoints);
        }
    }
}
