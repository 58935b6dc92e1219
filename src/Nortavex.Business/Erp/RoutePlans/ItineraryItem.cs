/*
 * Applies the create and save rules for one itinerary entry that links a route plan to a sales
 * document. On create it takes the plan ID from a parent form and limits selectable sales
 * documents to the company site already used in the plan. Before save it runs the uniqueness check
 * through the validation service taken from the container. It then rejects a document whose
 * company site differs from those of the plan's existing items.
 */
using System;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.Erp.RoutePlans
{
	public class ItineraryItem : BusinessSuiteBase
	{
	    protected override void OnCreate()
	    {
	        base.OnCreate();

	        // Only new items (ID 0) copy the plan ID from the parent, and only when the parent has
	        // a non-zero one, so stored items keep their plan.
	        if (ID == 0)
	        {
	            if (Parent != null && Parent.Properties.Exists("RoutePlan_ID") && Parent.Properties["RoutePlan_ID"].ValueAsInt64 != 0)
	            {
	                Properties["RoutePlanItem_RoutePlan_ID"].Value = Parent.Properties["RoutePlan_ID"].ValueAsInt64;
	            }
	        }

	        // TOP 1 without ORDER BY returns the site of any item in the plan. The save check
	        // below keeps items on one site, so any row gives the same value.
	        string getSalesCompanySite =
                $@"SELECT TOP 1 SalesDocument_CompanySite_ID " +
                $@" FROM terpRoutesPlansItems " +
                $@" INNER JOIN terpSalesDocuments ON RoutePlanItem_SalesDocument_ID = SalesDocument_ID" +
                $@" WHERE RoutePlanItem_RoutePlan_ID = {Properties["RoutePlanItem_RoutePlan_ID"].ValueAsInt64}";

            var companySite = Convert.ToInt64(GetSQLValue(getSalesCompanySite));
	        // A zero result means no site was found, and the sales document lookup stays
	        // unfiltered.
	        if (companySite != 0)
	        {
	            Properties["RoutePlanItem_SalesDocument_ID"].UserValidationRuleSQL = "SalesDocument_CompanySite_ID = " + companySite;
	        }
	    }

	    protected override void OnBeforeSave(ref bool Cancel)
	    {
	        base.OnBeforeSave(ref Cancel);

	        if (!Cancel)
	        {
	            try
	            {
	                var salesDocumentIds = new long[] { Properties["RoutePlanItem_SalesDocument_ID"].ValueAsInt64 };
	                var excludeRoutePlanItemIds = Enumerable.Empty<long>();

	                // An existing item excludes its own ID so that re-saving it does not count as
	                // a duplicate of itself.
	                if (ID != 0)
	                {
	                    excludeRoutePlanItemIds = new long[] {ID};
	                }

	                ContainerFactory.GetItem<IRoutePlanValidationService>()
	                    .AssertUniqueItineraryConstraint(Portal, salesDocumentIds, excludeRoutePlanItemIds );
                }
	            catch (Exception)
	            {
                    // Cancel is set before rethrowing so callers that read the flag also see the
                    // save as cancelled.
                    Cancel = true;
                    throw;
	            }

	        }

	        if (!Cancel)
	        {
	            // salles documents must contains only one common sales company
	            string getSalesCompaniesDifferences =
	                string.Format(
@"SELECT TOP 1 SalesDocument_CompanySite_ID 
                     FROM terpRoutesPlansItems 
                     INNER JOIN terpSalesDocuments ON SalesDocument_ID = RoutePlanItem_SalesDocument_ID 
                     WHERE RoutePlanItem_RoutePlan_ID = {0}
                     EXCEPT 
                     SELECT SalesDocument_CompanySite_ID 
                     FROM terpSalesDocuments 
                     WHERE SalesDocument_ID = {1}",
	                Properties["RoutePlanItem_RoutePlan_ID"].ValueAsInt64,
	                Properties["RoutePlanItem_SalesDocument_ID"].ValueAsInt64);

	            var differentSiteCompany = Convert.ToInt64(GetSQLValue(getSalesCompaniesDifferences));
	            if (differentSiteCompany != 0)
	            {
	                Cancel = true;
	                throw new LocalizableException("DeliveryNoteCompanySiteNotSame", "It is not possible to to draw map for sales documents from different company sites selected");
	            }
	        }
            
	    }
	}
}
