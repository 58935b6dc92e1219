/*
 * Static helpers for the calendar's scheduler: color blending, turning the time scale mode into
 * minutes, moving a resized appointment by one scale step, and shifting an end date at midnight by
 * one day.
 */
using System;
using System.Drawing;
using DevExpress.XtraScheduler;
using Nortavex.Controls;
using Nortavex.Controls.DateNavigator;
using Nortavex.Utils;

namespace Nortavex.Controls.Calendar.Helpers
{
    public static class SchedulerHelper
    {
        /// <summary>
        /// Each channel is color * amount + backColor * (1 - amount); amount should stay between 0
        /// and 1 so channels stay within 0 to 255. FromArgb with three values gives an opaque
        /// result, and the alpha of both inputs is ignored.
        /// </summary>
        public static Color Blend(Color color, Color backColor, double amount)
        {
            byte r = (byte)((color.R * amount) + backColor.R * (1 - amount));
            byte g = (byte)((color.G * amount) + backColor.G * (1 - amount));
            byte b = (byte)((color.B * amount) + backColor.B * (1 - amount));
            return Color.FromArgb(r, g, b);
        }

        public static int TimeScaleToMinutes(CalendarControl.MinuteMode timeScale)
        {
            switch (timeScale)
            {
                case CalendarControl.MinuteMode.Time15:
                    return 15;
                case CalendarControl.MinuteMode.Time30:
                    return 30;
                case CalendarControl.MinuteMode.Time60:
                    return 60;
                default:
                    // Any mode that is not listed falls back to 15 minutes.
                    return 15;
            }
        }

        /// <summary>
        /// Moves the start later and shortens the duration by the same step, so the end stays put:
        /// a start at 09:00 with 60 minutes and a 15-minute scale becomes 09:15 with 45 minutes,
        /// still ending at 10:00.
        /// </summary>
        public static void FixBugWithJumpToUpCell(this AppointmentResizeEventArgs e, int timeScaleToMinutes)
        {
            e.EditedAppointment.Start = e.EditedAppointment.Start.Add(TimeSpan.FromMinutes(timeScaleToMinutes));
            e.EditedAppointment.Duration = e.EditedAppointment.Duration.Add(-TimeSpan.FromMinutes(timeScaleToMinutes));
        }

        /// <summary>
        /// Keeps the start and shortens the duration by one step: 09:00 with 60 minutes on a
        /// 30-minute scale now ends at 09:30.
        /// </summary>
        public static void FixBugWithJumpThroughNextCell(this AppointmentResizeEventArgs e, int timeScaleToMinutes)
        {
            e.EditedAppointment.Duration = e.EditedAppointment.Duration.Add(-TimeSpan.FromMinutes(timeScaleToMinutes));
        }

        public static DateTime FixMultiDayAppointmentEndDate(this DateTime originalEndDate)
        {
            // Only hour and minute are checked: an end at 00:00 moves to 00:00 of the next day, so
            // the last day is fully covered, while 00:00:30 also counts as midnight.
            return originalEndDate.Hour == 0 && originalEndDate.Minute == 0 ? originalEndDate.AddDays(1) : originalEndDate;
        }

        public static DateTime UnFixMultiDayAppointmentEndDate(this DateTime originalEndDate)
        {
            // Reverses the shift above when IsDateOnly reports the value as date-only.
            return originalEndDate.IsDateOnly() ? originalEndDate.AddDays(-1) : originalEndDate;
        }
    }
}
