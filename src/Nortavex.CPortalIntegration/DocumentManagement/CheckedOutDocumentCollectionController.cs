/*
 * Limits the document list to documents checked out by the current portal user. GetFilter appends
 * a CheckOutUser filter holding the user's ID to the filters built by the base class, and GetTable
 * loads active documents through collectionModel with those filters, blocking until the table
 * arrives.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.CPortalIntegration.OpenAPIs;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    public class CheckedOutDocumentCollectionController : DocumentCollectionController
    {
        public CheckedOutDocumentCollectionController(Portal portal) : base(portal)
        {
        }

        public override Table GetTable(IReadOnlyList<SimpleSQLFilter> filters, int topCount, string searchText)
        {
            var cPortalFilters = GetFilter(filters);

            return collectionModel.Load(cPortalFilters, topCount, searchText)
                .ConfigureAwait(false).GetAwaiter().GetResult();
        }

        protected override List<IPrimeDocumentFilter> GetFilter(IReadOnlyList<SimpleSQLFilter> filters)
        {
            var result = base.GetFilter(filters);
            // The filter is appended after the base filters, so it reaches the query together with
            // any filters the user selected.
            result.Add(new Nortavex.CPortalIntegration.OpenAPIs.FilterForMultiLong("CheckOutUser",
                new long[] {portal.User.ID}));
            return result;
        }
    }
}
