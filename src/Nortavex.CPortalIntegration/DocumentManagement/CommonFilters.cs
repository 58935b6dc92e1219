/*
 * Turns a SimpleSQLFilter into a C Portal document filter chosen by its FilterID. Language,
 * priority, flag and explorer-tag IDs become multi-value filters over the filter's Int64Values.
 * The three modified-today, yesterday and recently IDs use fixed date-range factories. A custom
 * modified range uses the filter's DateTimeRange, and Unfiltered yields an EmptyFilter.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Common.Filters;
using Nortavex.CPortalIntegration.OpenAPIs;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    public static class CommonFilters
    {
        public static IPrimeDocumentFilter ToCPortalFilter(Portal portal, SimpleSQLFilter filter)
        {
            // Stays null when the ID matches none of the branches, so callers get null for an
            // unrecognised filter.
            IPrimeDocumentFilter result = null;
            var filterId = filter.FilterID;
            if (filterId == LanguageFilter.Id)
                result = new FilterForMultiLong("Language", filter.Int64Values);
            else if (filterId == PriorityFilter.Id)
                result = new FilterForMultiLong("Priority", filter.Int64Values);
            else if (filterId == FlagFilter.Id)
                result = new FilterForMultiLong("Flag", filter.Int64Values);
            else if (filterId == ModifiedTodayFilter.Id)
                result = FilterForDateRange.CreateModifiedToday();
            else if (filterId == ModifiedYesterdayFilter.Id)
                result = FilterForDateRange.CreateModifiedYesterday();
            else if (filterId == ModifiedRecentlyFilter.Id)
                result = FilterForDateRange.CreateModifiedRecently();
            else if (filterId == ExplorerTagsFilter.Id)
                result = new FilterForMultiLong("ExplorerTags", filter.Int64Values);
            else if (filterId == ModifiedDateRangeFilter.Id)
            {
                // Index 0 is read as the start and index 1 as the end, so DateTimeRange needs at
                // least two entries.
                var dates = filter.DateTimeRange;
                result = FilterForDateRange.CreateModified(dates[0], dates[1]);
            }
            else if (filterId == Unfiltered.Id)
                return new EmptyFilter();
            return result;
        }
    }
}
