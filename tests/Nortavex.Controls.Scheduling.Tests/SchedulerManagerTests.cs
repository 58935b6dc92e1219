/*
 * Builds the calendar control's scheduler manager on a real form. It checks that an appointment
 * with preparation time paints in the day view, and that moving the selected date requests the
 * appointments of the new range.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.Controls.Calendar;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Skin;
using Xunit;

namespace Nortavex.Controls.Scheduling.Tests
{
    public class SchedulerManagerTests
    {
        /// <summary>The calendar control's scheduler and date navigator, as it builds them on its container.</summary>
        private static SchedulerControlManager Manager(Form form)
        {
            // The portal, browser startup and skin are set up first; then the 800 by 600 box is
            // placed on the form and the manager is sized to fill it.
            var portal = LoggedInPortal.Begin();
            new OblaTec.BW2Browser.Startup().Init();
            BW2Skin.RegisterControlSkinType<BW2DefaultSkin>();
            BW2Skin.Instance.InitComplete();
            var box = new BW2PictureBox { Size = new Size(800, 600) };
            form.Controls.Add(box);
            var manager = new SchedulerControlManager(new ControlContainer(box, null, portal.Application), new ImageList());
            manager.Resize(Point.Empty, box.Size);
            return manager;
        }

        [Fact]
        public void Appointment_with_preparation_time_paints_in_the_day_view()
        {
            using (var form = new Form())
            {
                var manager = Manager(form);
                // A one-day view on the day of a one-hour appointment with 15 minutes of
                // preparation.
                manager.ViewMode = CalendarControl.DayMode.Day1;
                manager.SelectedDate = new DateTime(2026, 3, 10);
                manager.LoadItems(new List<CalendarControl.Item>
                {
                    new CalendarControl.Item { ID = 1, StartDateTime = new DateTime(2026, 3, 10, 9, 0, 0), EndDateTime = new DateTime(2026, 3, 10, 10, 0, 0), Preparation = 15, Text = "Visit" },
                });

                var scheduler = manager.ContainerControl.Controls[0];
                using (var bitmap = new Bitmap(scheduler.Width, scheduler.Height))
                {
                    // There is no assertion; the test passes as long as drawing the scheduler does
                    // not throw.
                    scheduler.DrawToBitmap(bitmap, new Rectangle(Point.Empty, scheduler.Size));
                }
            }
        }

        [Fact]
        public void Moving_the_scheduler_to_another_month_loads_that_month()
        {
            using (var form = new Form())
            {
                var manager = Manager(form);
                LoadAppointmentsEventAgrs loaded = null;
                // Records the last LoadAppointments arguments; if the event is not raised, loaded
                // stays null and the range check fails.
                manager.LoadAppointments += (s, e) => loaded = e;

                // The raised range must include the newly selected date three months ahead.
                manager.SelectedDate = DateTime.Today.AddMonths(3);

                Assert.InRange(DateTime.Today.AddMonths(3), loaded.StartDate, loaded.EndDate);
            }
        }
    }
}
