using System;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraScheduler;
using Nortavex.Controls.Calendar;
using Nortavex.Controls.Calendar.Helpers;
using Nortavex.Controls.DateNavigator;
using Nortavex.Controls.Extensions;
using Xunit;

namespace Nortavex.Controls.Scheduling.Tests
{
    public class CalendarTests
    {
        [Fact]
        public void Calendar_lists_the_appointments_of_the_shown_day_with_their_items()
        {
            var storage = new SchedulerStorage();
            using (var images = new ImageList())
            using (var calendar = new CustomSchedulerControl(storage, images))
            {
                var day = new DateTime(2026, 3, 10);
                Add(storage, new CalendarControl.Item { ID = 1, Subject = "Visit", StartDateTime = day.AddHours(9), EndDateTime = day.AddHours(10) });
                Add(storage, new CalendarControl.Item { ID = 2, Subject = "Call", StartDateTime = day.AddHours(14), EndDateTime = day.AddHours(15) });
                Add(storage, new CalendarControl.Item { ID = 3, Subject = "Next day", StartDateTime = day.AddDays(1).AddHours(9), EndDateTime = day.AddDays(1).AddHours(10) });

                calendar.Start = day;

                Assert.Equal(new long[] { 1, 2 }, calendar.GetVisibleAppointments().Select(a => a.GetSourceItem().ID));
            }
        }

        [Fact]
        public void Month_view_selection_in_the_date_navigator_shows_the_whole_month()
        {
            using (var calendar = new SchedulerControl(new SchedulerStorage()))
            using (var navigator = new CustomDateNavigator { SchedulerControl = calendar })
            {
                calendar.ActiveViewType = SchedulerViewType.Month;
                navigator.SetSelectionRange(new DateTime(2026, 3, 10), new DateTime(2026, 3, 12));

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
            Assert.Equal(end.AddHours(17), end.AddHours(17).FixMultiDayAppointmentEndDate());
        }

        private static void Add(SchedulerStorage storage, CalendarControl.Item item)
        {
            var appointment = storage.CreateAppointment(AppointmentType.Normal, item.StartDateTime, item.EndDateTime, item.Subject);
            appointment.SetSourceItem(item);
            storage.Appointments.Add(appointment);
        }
    }
}
