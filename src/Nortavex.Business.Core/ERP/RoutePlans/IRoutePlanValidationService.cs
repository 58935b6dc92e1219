/*
 * Declares route plan uniqueness checks: itineraries per sales document, and sales trips per
 * account and plan. Each check is given route plan item ids to exclude.
 */
using OblaTec.BW2Browser;
using System.Collections.Generic;

namespace Nortavex.Business.Erp.RoutePlans
{
    public interface IRoutePlanValidationService
    {
        void AssertUniqueItineraryConstraint(Portal portal, IEnumerable<long> salesDocumentIds, IEnumerable<long> excludeRoutePlanItemIds);
        void AssertUniqueSalesTripConstraint(Portal portal, IEnumerable<long> accountIds, long routePlanId, IEnumerable<long> excludeRoutePlanItemIds);
    }
}
