/*
 * Represents one stop on a sales trip. A new stop takes its plan ID from the parent when created.
 * Before each save, a validation service checks the stop's account against the trip, and a failed
 * check cancels the save and rethrows.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.Erp.RoutePlans
{
    public class SalesTripItem : BusinessSuiteBase
    {
        protected override void OnCreate()
        {
            base.OnCreate();

            // Only unsaved items (ID 0) whose parent has a nonzero plan ID copy that ID, so an
            // existing item keeps its stored link.
            if (ID == 0 && Parent != null && Parent.Properties.Exists("SalesRoutePlan_ID") && Parent.Properties["SalesRoutePlan_ID"].ValueAsInt64 != 0)
            {
                Properties["SalesRoutePlanItem_SalesRoutePlan_ID"].Value = Parent.Properties["SalesRoutePlan_ID"].Value;
            }
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            if (!Cancel)
            {
                try
                {
                    var accountIds = new[] { Properties["SalesRoutePlanItem_Account_ID"].ValueAsInt64 };

                    // An unsaved item passes an empty ID list, and a saved item passes only its
                    // own ID.
                    var salesTripItemIds = Enumerable.Empty<long>();
                    if (ID != 0)
                    {
                        salesTripItemIds = new[] { ID };
                    }

                    var salesTripId = Properties["SalesRoutePlanItem_SalesRoutePlan_ID"].ValueAsInt64;

                    ContainerFactory.GetItem<IRoutePlanValidationService>().AssertUniqueSalesTripConstraint(Portal, accountIds, salesTripId, salesTripItemIds);
                }
                catch (Exception)
                {
                    // Cancel is set before rethrowing, so the save is marked cancelled even though
                    // the exception still propagates.
                    Cancel = true;
                    throw;
                }
            }
        }
    }
}
