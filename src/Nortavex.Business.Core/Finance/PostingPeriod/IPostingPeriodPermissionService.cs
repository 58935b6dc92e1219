/*
 * Checks a posting permission for a company over a date range or one date; an omitted site id
 * defaults to 0.
 */
using System;

namespace Nortavex.Business.Finance.PostingPeriod
{
    public interface IPostingPeriodPermissionService
    {
        bool HasPermission(PostingPeriodPermissions permission, DateTime fromDate, DateTime toDate,
            long companyId, long companySiteId = 0);
        bool HasPermission(PostingPeriodPermissions permission, DateTime date, long companyId, long companySiteId = 0);
    }
}
