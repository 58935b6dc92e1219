/*
 * Maps one grid filter, identified by its FilterID, to the matching cPortal document filter
 * object. ToCPortalFilter walks a single if/else chain, comparing the ID against the document
 * management filter constants. The first matching branch builds a date range, multi-ID, checkbox,
 * integer range or single-value filter. It reads the SimpleSQLFilter's values only where that kind
 * of filter needs them. An unmatched ID yields null. DocumentCollectionController.GetFilter treats
 * null as the cue to try CommonFilters, and throws if that also returns nothing.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.DocumentManagement;
using System;
using DocumentManagementFilters = Nortavex.Business.Constants.DocumentManagement.Filters;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    /// <summary>
    /// Holds no state, so each call depends only on the portal and the filter passed in. Supporting
    /// a new document filter means adding another branch to the chain, with its cPortal field or
    /// check name.
    /// </summary>
    public static class DocumentFilters
    {
        /// <summary>
        /// Parse BW2Techologies SimpleSQLFilter to a suitable Filter for cPortal
        /// All document filters must be defined in the DocumentFilters class @ BW2Browser.
        /// </summary>
        /// <param name="portal"></param>
        /// <param name="filter"></param>
        /// <returns></returns>
        public static IPrimeDocumentFilter ToCPortalFilter(Portal portal, SimpleSQLFilter filter)
        {
            // Starts as null so that an ID matching no branch falls through and is reported by
            // returning null, not by throwing.
            IPrimeDocumentFilter? filterInstance = null;

            // The ID is read once and compared against each constant in turn. Only the first
            // branch with an equal ID runs.
            var id = filter.FilterID;

            // Most recognized filters: https://api.cportal.io/pp_api/document-filter-examples.html

            // DateRange filters
            if (id == DocumentManagementFilters.InformationModifiedTodayFilter.Id)
            {
                // The today and yesterday windows are built by the cPortal helpers themselves, so
                // no date arithmetic happens here.
                filterInstance = OpenAPIs.FilterForDateRange.CreateModifiedToday();
            }
            else if (id == DocumentManagementFilters.InformationModifiedYesterdayFilter.Id)
            {
                filterInstance = OpenAPIs.FilterForDateRange.CreateModifiedYesterday();
            }
            else if (id == DocumentManagementFilters.InformationModifiedRecentlyFilter.Id)
            {
                // The +1 makes sure the current day documents are included, without them only documents not modified
                // today are counted in the last seven days filter
                filterInstance = OpenAPIs.FilterForDateRange.CreateModified(
                    dateFrom: DateTime.Today.AddDays(-7),
                    dateTo: DateTime.Today.AddDays(1));
            }
            else if (id == DocumentManagementFilters.InformationModifiedDateRangeFilter.Id)
            {
                // Precondition: DateTimeRange must hold at least two entries, read as from and to,
                // or the indexing fails. Both values are passed as they stand, without the extra
                // day added in the recent-changes branch.
                var dateRange = filter.DateTimeRange;
                filterInstance = OpenAPIs.FilterForDateRange.CreateModified(
                    dateFrom: dateRange[0],
                    dateTo: dateRange[1]
                );
            }

            // MultiLong filters
            else if (id == DocumentManagementFilters.MyDocumentsFilter.Id)
            {
                // Ignores the filter's own values and limits Owner to the signed-in user's ID
                // alone.
                filterInstance = new OpenAPIs.FilterForMultiLong("Owner", new long[] { portal.User.ID });
            }
            else if (id == DocumentManagementFilters.OwnerFilter.Id)
            {
                // Passes the filter's Int64Values straight through as the owner IDs to match. An
                // empty selection is forwarded unchanged.
                filterInstance = new OpenAPIs.FilterForMultiLong("Owner", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.CreatedByUserFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("CreatedByUser", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.TagFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("Identifier", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.PersonalTagFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("MyIdentifier", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.ExplorerTagsFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("ExplorerTags", filter.Int64Values);
            }

            // Checkbox filters
            else if (id == DocumentManagementFilters.ArchivedFilter.Id)
            {
                // Checkbox filters carry no values. The presence of the filter is what switches
                // the named condition on.
                filterInstance = new OpenAPIs.FilterCheck("Archived");
            }
            else if (id == DocumentManagementFilters.NotArchivedFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("NotArchived");
            }
            else if (id == DocumentManagementFilters.CheckedOutFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("CheckedOut");
            }
            else if (id == DocumentManagementFilters.FavoritesFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("Favorites");
            }
            else if (id == DocumentManagementFilters.PublishedForWebUserFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("PublishedForWebUser");
            }
            else if (id == DocumentManagementFilters.PublishedForAllWebUsersFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("PublishedForAllWebUsers");
            }
            else if (id == DocumentManagementFilters.TypeWordFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("DocumentType_Word");
            }
            else if (id == DocumentManagementFilters.TypeExcelFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("DocumentType_Excel");
            }
            else if (id == DocumentManagementFilters.TypePowerPointFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("DocumentType_PowerPoint");
            }
            else if (id == DocumentManagementFilters.TypeImageFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("DocumentType_Image");
            }
            else if (id == DocumentManagementFilters.TypePdfFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterCheck("DocumentType_Pdf");
            }
            // Double checkbox filter "Small" c# 'between and' is inclusive, cRelate 'size between and' is inclusive
            else if (id == DocumentManagementFilters.Size10KBFilter.Id)
            {
                // Sizes step in decimal units, so this bucket runs from 0 to 10_000, not 10_240.
                // With both ends inclusive, a size exactly on a shared boundary such as 10_000 is
                // matched by this bucket and by the next one.
                filterInstance = new OpenAPIs.FilterForIntegerRange("Size", 0, 10_000);
            }
            else if (id == DocumentManagementFilters.Size100KBFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForIntegerRange("Size", 10_000, 100_000);
            }
            else if (id == DocumentManagementFilters.Size1MBFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForIntegerRange("Size", 100_000, 1_000_000);
            }
            else if (id == DocumentManagementFilters.Size5MBFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForIntegerRange("Size", 1_000_000, 5_000_000);
            }
            else if (id == DocumentManagementFilters.Size10MBFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForIntegerRange("Size", 5_000_000, 10_000_000);
            }
            else if (id == DocumentManagementFilters.SizeOver10MBFilter.Id)
            {
                // The open-ended top bucket is capped at 2_000_000_000. That cap still fits in an
                // int, whose maximum is 2_147_483_647.
                filterInstance = new OpenAPIs.FilterForIntegerRange("Size", 10_000_000, 2_000_000_000);
            }
            else if (id == DocumentManagementFilters.RecentlyUsedFilter.Id)
            {
                // Uses a fixed look-back of 20, passed as the single value for UsedRecently. The
                // filter's own values are never read.
                int days = 20;
                filterInstance = new OpenAPIs.FilterForSingleLong("UsedRecently", days);
            }
            // MultiLong filter with order_Id. cRelate backend converts the order_id filter to file filter.
            else if (id == DocumentManagementFilters.AccountFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("Account", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.ContactFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("Contact", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.ProjectFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("Project", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.EmployeeFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("Employee", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.ItemsFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("Items", filter.Int64Values);
            }
            else if (id == DocumentManagementFilters.ProductVariantFilter.Id)
            {
                filterInstance = new OpenAPIs.FilterForMultiLong("ProductVariants", filter.Int64Values);
            }

            // Callers must check for null before using the result, as
            // DocumentCollectionController.GetFilter does.
            return filterInstance;
        }
    }
}
