/*
 * Implements two duplicate checks for route plans. Each builds a SQL query from the given IDs,
 * reads at most one conflicting row and throws a LocalizableException that names the conflict. The
 * itinerary check searches every route plan for any of the sales documents. The sales-trip check
 * searches only the given sales route plan for any of the accounts. Both skip the item IDs in the
 * exclusion list, so an item being re-saved does not conflict with itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using OblaTec.BW2Browser;

namespace Nortavex.Business.Erp.RoutePlans
{
	public class RoutePlanValidationService : IRoutePlanValidationService
	{
        public void AssertUniqueItineraryConstraint(Portal portal, IEnumerable<long> salesDocumentIds,
            IEnumerable<long> excludeRoutePlanItemIds)
        {
            string sql =
                $@"SELECT TOP 1 SalesDocument_Number, RoutePlan_ID, RoutePlan_Name FROM terpRoutesPlansItems " +
                $@" INNER JOIN terpRoutesPlans ON RoutePlan_ID = RoutePlanItem_RoutePlan_ID" +
                $@" INNER JOIN terpSalesDocuments ON SalesDocument_ID = RoutePlanItem_SalesDocument_ID " +
                $@" WHERE RoutePlanItem_SalesDocument_ID IN ({string.Join(", ", salesDocumentIds)})";

            // The exclusion clause is added only for a non-empty list, since IN () is not valid
            // SQL.
            if (excludeRoutePlanItemIds.Any())
            {
                sql += $" AND NOT RoutePlanItem_ID IN ({string.Join(", ", excludeRoutePlanItemIds)})";
            }

            var routePlanItemsTable = portal.GetTable(sql);
            if (routePlanItemsTable.RowCount > 0)
            {
                var routePlanName = routePlanItemsTable.GetValueAsString(0, "RoutePlan_Name");
                // A blank plan name falls back to the plan ID so the message still identifies the
                // plan.
                if (string.IsNullOrEmpty(routePlanName.Trim()))
                {
                    routePlanName = routePlanItemsTable.GetValueAsInt64(0, "RoutePlan_ID").ToString();
                }

                var exception = new LocalizableException("SalesDocumentAlreadyIncludedInRoutePlan", "Sales document [{documentNumber}] is already included in route plan [{routePlanName}]");
                // SetString fills the {documentNumber} and {routePlanName} placeholders of the
                // message text.
                exception.LocalizableMessage.SetString("documentNumber", routePlanItemsTable.GetValueAsString(0, "SalesDocument_Number"));
                exception.LocalizableMessage.SetString("routePlanName", routePlanName);

                throw exception;
            }
        }

	    public void AssertUniqueSalesTripConstraint(Portal portal, IEnumerable<long> accountIds,
            long routePlanId, IEnumerable<long> excludeRoutePlanItemIds)
	    {
            string sql =
                $@"SELECT TOP 1 Account_LastName, SalesRoutePlan_ID, SalesRoutePlan_Name FROM terpSalesRoutesPlansItems " +
                $@" INNER JOIN terpSalesRoutesPlans ON SalesRoutePlan_ID = SalesRoutePlanItem_SalesRoutePlan_ID" +
                $@" INNER JOIN terpAccounts ON Account_ID = SalesRoutePlanItem_Account_ID " +
                $@" WHERE SalesRoutePlanItem_Account_ID IN ({string.Join(", ", accountIds)})" + 
                $@" AND SalesRoutePlanItem_SalesRoutePlan_ID = {routePlanId}";

            if (excludeRoutePlanItemIds.Any())
            {
                sql += $" AND NOT SalesRoutePlanItem_ID IN ({string.Join(", ", excludeRoutePlanItemIds)})";
            }
            var routePlansItemsTable = portal.GetTable(sql);
            if (routePlansItemsTable.RowCount > 0)
            {
                var routePlanName = routePlansItemsTable.GetValueAsString(0, "SalesRoutePlan_Name");
                if (string.IsNullOrEmpty(routePlanName.Trim()))
                {
                    routePlanName = routePlansItemsTable.GetValueAsInt64(0, "SalesRoutePlan_ID").ToString();
                }

                var exception = new LocalizableException("AccounttAlreadyIncludedInRoutePlan", 
                    "Address [{accountName}] is already included in route plan [{routePlanName}]");

                // The account is identified in the message by its last name only.
                exception.LocalizableMessage.SetString("accountName", routePlansItemsTable.GetValueAsString(0, "Account_LastName"));
                exception.LocalizableMessage.SetString("routePlanName", routePlanName);

                throw exception;
            }
        }
	}

}
