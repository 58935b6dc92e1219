using System;
using Nortavex.Business.Finance.PostingPeriod;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// Posting period rights as the service Startup registers reads them from the portal's tables.
    /// </summary>
    public class PostingPeriodTests
    {
        // The user may post to the general ledger of company 2 in March 2026 only. A range from
        // the last day of March, 10:00, to 1 April, 09:00, holds a day of April, so it is refused.
        [Fact]
        public void RangeWithTimesOfDayIsCheckedOnEveryCalendarDayItTouches()
        {
            Program.Join();
            LoggedInPortal.Rows("FROM terpBookingsLimitationsUsers", "BookingLimitation_Company_ID, BookingLimitation_CompanySite_ID, BookingLimitation_From_Date, BookingLimitation_To_Date, " +
                "BookingLimitationUser_User_ID, BookingLimitationUser_GeneralLedger, BookingLimitationUser_Debtors, BookingLimitationUser_Creditors",
                2L, 0L, new DateTime(2026, 3, 1), new DateTime(2026, 3, 31), 1L, true, false, false);
            var service = ContainerFactory.GetItem<PostingPeriodPermissionService>();

            Assert.True(service.HasPermission(PostingPeriodPermissions.GeneralLedger, new DateTime(2026, 3, 30, 10, 0, 0), new DateTime(2026, 3, 31, 9, 0, 0), 2, 3));
            Assert.False(service.HasPermission(PostingPeriodPermissions.GeneralLedger, new DateTime(2026, 3, 31, 10, 0, 0), new DateTime(2026, 4, 1, 9, 0, 0), 2, 3));
        }

        // The user has no posting period rows at all, and company 4 has no sites in the cache:
        // asked without a site, as the ledger transfer asks for each company, he may not post.
        [Fact]
        public void UserWithoutRowsMayNotPostToACompanyWithoutSites()
        {
            Program.Join();
            var service = ContainerFactory.GetItem<PostingPeriodPermissionService>();

            Assert.False(service.HasPermission(PostingPeriodPermissions.GeneralLedger, new DateTime(2026, 3, 2), 4));
            Assert.False(service.HasPermission(PostingPeriodPermissions.GeneralLedger, new DateTime(2026, 3, 2), new DateTime(2026, 3, 3), 4, 0));
        }
    }
}
