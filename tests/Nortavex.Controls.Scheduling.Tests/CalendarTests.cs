/*
 * Checks two calendar helpers. Applying a date navigator selection in month view widens it to the
 * whole month, and all-day end dates are moved to the next midnight for display and moved back
 * when reported.
 */
using System;
using DevExpress.XtraScheduler;
using Nortavex.Controls.Calendar.Helpers;
using Nortavex.Controls.DateNavigator;
using Xunit;

namespace Nortavex.Controls.Scheduling.Tests
{
    public class CalendarTests
    {
        [Fact]
        public void Month_view_selection_in_the_date_navigator_shows_the_whole_month()
        {
            using (var calendar = new SchedulerControl(new SchedulerStorage()))
            using (var navigator = new CustomDateNavigator { SchedulerControl = calendar })
            {
                calendar.ActiveViewType = SchedulerViewType.Month;
                navigator.SetSelectionRange(new DateTime(2026, 3, 10), new DateTime(2026, 3, 12));

                // A three-day selection inside a 31-day month is applied; the expected interval
                // starts on the month's first day and lasts 31 days, and the view stays Month.
                navigator.GetController().ApplySelection();

                Assert.Equal(SchedulerViewType.Month, calendar.ActiveViewType);
                Assert.Equal(new DevExpress.XtraScheduler.TimeInterval(new DateTime(2026, 3, 1), TimeSpan.FromDays(31)), calendar.SelectedInterval);
            }
        }

        [Fact]
        public void All_day_end_is_shown_to_the_next_midnight_and_reported_back_unchanged()
        {
            var end = new DateTime(2026, 3, 10);

            var shown = end.FixMultiDayAppointmentEndDate();

            Assert.Equal(new DateTime(2026, 3, 11), shown);
            Assert.Equal(end, shown.UnFixMultiDayAppointmentEndDate());
            // An end with a time of day is not treated as all-day and comes back unchanged.
            Assert.Equal(end.AddHours(17), end.AddHours(17).FixMultiDayAppointmentEndDate());
        }
    }
}
