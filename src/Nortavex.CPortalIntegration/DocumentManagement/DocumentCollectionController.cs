using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.CPortalIntegration.DocumentManagement;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    /// <summary>
    /// Supplies the document list table and per-row actions by turning the selected filters into
    /// portal document filters and loading through the collection model.
    /// </summary>
    public class DocumentCollectionController : IControlTableDataProvider
    {
        protected readonly DocumentCollectionModel collectionModel;
        protected readonly Portal portal;

        public DocumentCollectionController(Portal portal)
        {
            this.collectionModel = new DocumentCollectionModel(portal);
            this.portal = portal;
        }

        /// <summary>
        /// Retrieves the table of data for the Document Collection control.
        /// Constructs the query based on the provided parameters.
        /// </summary>
        /// <returns>
        /// Returns a table containing the loaded documents, along with associated metadata.
        /// </returns>
        public virtual Table GetTable(IReadOnlyList<SimpleSQLFilter> filters, int topCount, string searchText)
        {
            // Filters are translated before loading, so an unsupported filter throws here and
            // nothing is loaded.
            var sqlFilters = GetFilter(filters);
            // The async load is blocked on synchronously because the table provider contract
            // returns a plain Table; ConfigureAwait(false) keeps the continuation off the caller's
            // context so the wait does not deadlock on the UI thread.
            return this.collectionModel
                .Load(sqlFilters, topCount, searchText)
                .ConfigureAwait(false)
                .GetAwaiter()
                .GetResult();
        }

        public virtual IReadOnlyList<ActionInfo> GetObjectActions(Dictionary<string, object> itemRowValues, ObjectActionsRequestContext objectActionsRequestContext)
        {
            return this.collectionModel
                .GetActionInfos(itemRowValues, objectActionsRequestContext);
        }

        /// <summary>
        /// Transform the filter values into cPortal queries. See https://api.cportal.io/pp_api/document-filter-examples.html for examples.
        /// </summary>
        /// <param name="filters"></param>
        /// <returns></returns>
        protected virtual List<IPrimeDocumentFilter> GetFilter(IReadOnlyList<SimpleSQLFilter> filters)
        {
            // Filters sharing a FilterID are merged into one clone whose ExtKey joins all their
            // Int64Values with "; ", so ids 3 and 7 give "3; 7". The clone keeps the originals
            // unchanged.
            var cPortalFilters = filters
                .GroupBy(c => c.FilterID)
                .Select(c => { var f = (SimpleSQLFilter)c.First().Clone(); f.ExtKey = String.Join("; ", c.SelectMany(f => f.Int64Values)); return f; })
                .Select((SimpleSQLFilter filter) =>
                {
                    // Document filters
                    IPrimeDocumentFilter cPortalFilter = DocumentFilters.ToCPortalFilter(portal, filter);

                    // Common filters
                    if (cPortalFilter == null)
                    {
                        // This will throw an exception if the filter is not supported
                        cPortalFilter = CommonFilters.ToCPortalFilter(portal, filter)
                            // Or throw an exception if the filter is not supported
                            ?? throw new NotImplementedException($"Filter [{(portal.Translation.ContainsTranslation(filter.CaptionKey, null) ? portal.Translation.GetFieldCurrentCaption(filter.CaptionKey, null) : filter.CaptionKey)}] is not supported");
                    }

                    // A null result never gets here: a filter unknown to both DocumentFilters and
                    // CommonFilters throws instead, named by its translated caption when one
                    // exists.
                    return cPortalFilter;
                })
                // Filter out empty filters. A filter is considered empty if it has no effect on the query results.
                // For example, a filter that can return all rows resulting in the same result as if it was not applied.
                .Where(filter => filter is not OpenAPIs.EmptyFilter)
                .ToList();

            // The list may be empty when every filter was an EmptyFilter or none were given.
            return cPortalFilters;
        }
    }
}
