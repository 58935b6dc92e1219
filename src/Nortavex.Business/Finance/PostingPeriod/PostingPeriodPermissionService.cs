/*
 * Answers posting-period permission checks from an in-memory copy of the booking-limitation rows,
 * kept per user, plus a map from each company to its cached company sites. The constructor loads
 * both and subscribes to the application's item events, and any change to a posting-period or
 * posting-period-user item reloads everything. A check asks whether a row for the company
 * (site-specific or company-wide) covers the date and carries the requested flag. A range check
 * requires this for every calendar day. Service users are checked against the rows of all users
 * and ignore the requested flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Finance.PostingPeriod
{
    /// <summary>
    /// One loaded limitation row for one user; FromDate and ToDate hold dates only, both bounds
    /// inclusive, and CompanySiteId 0 marks a company-wide row.
    /// </summary>
    internal class PostingPeriodPermissionData
    {
        public long UserId { get; set; }
        public long CompanyId { get; set; }
        public long CompanySiteId { get; set; }
        public DateTime FromDate { get; set; }
        public DateTime ToDate { get; set; }
        public PostingPeriodPermissions Permissions { get; set; }
    }

    public class PostingPeriodPermissionService : IPostingPeriodPermissionService, IDisposable
    {
        /// <summary>
        /// Static, so reloads are serialized across every instance of the service, not just this
        /// one; the check methods read the fields without taking it.
        /// </summary>
        private static readonly object lockObject = new object();
        private readonly Portal portal;
        /// <summary>
        /// Keyed by user id; for a non-service user only that user's rows are loaded, so it holds
        /// at most one key.
        /// </summary>
        private ILookup<long, PostingPeriodPermissionData> postingPeriodPermissions;
        /// <summary>
        /// Company id to the ids of its cached company sites, used when a check is made without a
        /// site.
        /// </summary>
        private ILookup<long, long> companySites;

        /// <summary>
        /// Loads before subscribing, so the caches are filled before any event can trigger a
        /// reload.
        /// </summary>
        public PostingPeriodPermissionService(Portal portal)
        {
            this.portal = portal;
            this.LoadPostingPeriods();
            this.portal.Application.ItemCreated += this.Application_ItemChanged;
            this.portal.Application.ItemUpdated += this.Application_ItemChanged;
            this.portal.Application.ItemDelete += this.Application_ItemChanged;
        }

        /// <summary>
        /// Every day from fromDate to toDate, both inclusive, must pass on its own; 30 Jan to 1 Feb
        /// checks three days and fails if any one is not covered. An end before the start throws
        /// ArgumentException while the days are enumerated.
        /// </summary>
        public bool HasPermission(PostingPeriodPermissions permission, DateTime fromDate, DateTime toDate,
            long companyId, long companySiteId = 0)
        {
            if (portal.User.IsServiceUser)
            {
                // Passing None makes HasFlag true for every row, so for a service user any row of
                // any user covering the company, site and day is enough, whatever permission was
                // asked for.
                return GetDateRange(fromDate, toDate).All(date =>
                           HasPermission(PostingPeriodPermissions.None, postingPeriodPermissions.SelectMany(x => x), date, companyId, companySiteId));
            }

            return GetDateRange(fromDate, toDate).All(date =>
                       HasPermission(permission, GetCurrentUserPostingPermissions(), date, companyId, companySiteId));
        }

        public bool HasPermission(PostingPeriodPermissions permission, DateTime date, long companyId, long companySiteId = 0)
        {
            if (portal.User.IsServiceUser)
            {
                return this.HasPermission(PostingPeriodPermissions.None, postingPeriodPermissions.SelectMany(x => x), date, companyId, companySiteId);
            }

            return this.HasPermission(permission, GetCurrentUserPostingPermissions(), date, companyId, companySiteId);
        }

        /// <summary>
        /// With no site given, either a company-wide right or a right for every site of the company
        /// will do. A company with no cached sites needs the company-wide right.
        /// </summary>
        private bool HasPermission(PostingPeriodPermissions permission, IEnumerable<PostingPeriodPermissionData> userPermissions, DateTime date, long companyId, long companySiteId)
        {
            // A given site is matched by a row for that site or by a company-wide row.
            if (companySiteId != 0)
            {
                return HasPermissionInner(permission, userPermissions, date, companyId, companySiteId);
            }

            // Example: company 5 with cached sites 11 and 12 and no company-wide row passes only
            // if rows cover both site 11 and site 12 on the date; covering site 11 alone fails.
            // Without the Any test, All over no sites would be true, so a company without cached
            // sites could pass on nothing.
            return HasPermissionInner(permission, userPermissions, date, companyId, 0) 
                || (companySites[companyId].Any() && companySites[companyId].All(x => HasPermissionInner(permission, userPermissions, date, companyId, x)));
        }

        private static bool HasPermissionInner(PostingPeriodPermissions permission, IEnumerable<PostingPeriodPermissionData> userPermissions, DateTime date, long companyId, long companySiteId)
        {
            // Drops the time so a timestamp on the last allowed day still lies within ToDate,
            // which was stored as a date.
            date = date.Date;
            return userPermissions.Any(x =>
                       x.CompanyId == companyId &&
                       (x.CompanySiteId == companySiteId || x.CompanySiteId == 0) &&
                       x.FromDate <= date && x.ToDate >= date &&
                       x.Permissions.HasFlag(permission));
        }

        private IEnumerable<PostingPeriodPermissionData> GetCurrentUserPostingPermissions()
        {
            // The lookup indexer gives an empty sequence for a user with no rows, so every check
            // for that user fails.
            return (this.postingPeriodPermissions[this.portal.User.ID] ?? Enumerable.Empty<PostingPeriodPermissionData>());
        }

        private void LoadPostingPeriods()
        {
            lock (lockObject)
            {
                // The BOID conditions sit in the join's ON clause; since it is an inner join they
                // filter rows as a WHERE would.
                var parameters = $@"SELECT BookingLimitation_Company_ID, BookingLimitation_CompanySite_ID, BookingLimitation_From_Date, BookingLimitation_To_Date,
BookingLimitationUser_User_ID, BookingLimitationUser_GeneralLedger, BookingLimitationUser_Debtors, BookingLimitationUser_Creditors
FROM terpBookingsLimitationsUsers
INNER JOIN terpBookingsLimitations ON BookingLimitation_ID = BookingLimitationUser_BookingLimitation_ID
AND BookingLimitation_BOID = {Constants.Finance.Objects.PostingPeriod.Id}
AND BookingLimitationUser_BOID = {Constants.Finance.Objects.PostingPeriodUser.Id}";
                if (!portal.User.IsServiceUser)
                {
                    // Appended to the same ON clause, limiting an ordinary user to their own rows;
                    // service users load the rows of all users.
                    parameters += $" AND BookingLimitationUser_User_ID = {portal.User.ID}";
                }

                Table table = portal.GetTableNoCacheUpdate(parameters);
                // The whole lookup is rebuilt and assigned in one step, so readers see either the
                // old set or the new one.
                postingPeriodPermissions = table.GetTableRows().Select(r => new PostingPeriodPermissionData
                {
                    UserId = r.AsInt64("BookingLimitationUser_User_ID"),
                    CompanyId = r.AsInt64("BookingLimitation_Company_ID"),
                    CompanySiteId = r.AsInt64("BookingLimitation_CompanySite_ID"),
                    FromDate = r.AsDateTime("BookingLimitation_From_Date").Date,
                    ToDate = r.AsDateTime("BookingLimitation_To_Date").Date,
                    Permissions = PostingPeriodPermissions.None
                        | (r.AsBoolean("BookingLimitationUser_GeneralLedger") ? PostingPeriodPermissions.GeneralLedger : 0)
                        | (r.AsBoolean("BookingLimitationUser_Debtors") ? PostingPeriodPermissions.Debtors : 0)
                        | (r.AsBoolean("BookingLimitationUser_Creditors") ? PostingPeriodPermissions.Creditors : 0)
                }).ToLookup(x => x.UserId);

                // Sites come from the portal cache, not from the query, so the company-to-site map
                // reflects whatever is cached at reload time.
                var csIds = this.portal.Cache.GetCachedIDs(Constants.Organization.Objects.CompanySite.Id);

                // Each site id is paired with its company id read through the cache, then grouped
                // by company id.
                companySites = csIds.Select(csId => (csId, portal.Cache.GetItemID(csId, "[{CompanySite_Company_ID}]")))
                    .ToLookup(x => x.Item2, x => x.Item1);
            }
        }

        private void Application_ItemChanged(long ItemID, BusinessObjectInfo boi)
        {
            // Items of every other business object are ignored; a posting-period or
            // posting-period-user change reloads everything rather than patching one row.
            if (boi.ID == Constants.Finance.Objects.PostingPeriod.Id || boi.ID == Constants.Finance.Objects.PostingPeriodUser.Id)
            {
                LoadPostingPeriods();
            }
        }

        private static IEnumerable<DateTime> GetDateRange(DateTime startDate, DateTime endDate)
        {
            startDate = startDate.Date;
            endDate = endDate.Date;
            // Only the date parts are compared, so the same day with a later start time is still
            // valid.
            if (endDate < startDate)
            {
                throw new ArgumentException("endDate must be greater than or equal to startDate");
            }

            // Iterator method: nothing, including the argument check, runs until the caller
            // enumerates it.
            for (; startDate <= endDate; startDate = startDate.AddDays(1))
            {
                yield return startDate;
            }
        }

        /// <summary>
        /// Removes the three handlers added in the constructor; while they stay attached the
        /// portal's application keeps a reference to this instance and reloads keep running.
        /// </summary>
        public void Dispose()
        {
            this.portal.Application.ItemCreated -= this.Application_ItemChanged;
            this.portal.Application.ItemUpdated -= this.Application_ItemChanged;
            this.portal.Application.ItemDelete -= this.Application_ItemChanged;
        }
    }
}
