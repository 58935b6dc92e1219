using System;

namespace Nortavex.Utils
{
    /// <summary>
    /// Date helpers. Results are dates without a time of day; weeks run Monday to Sunday.
    /// </summary>
    public static class DateTimeExtensions
    {
        public static DateTime FirstDayOfMonth(this DateTime date)
        {
            return new DateTime(date.Year, date.Month, 1);
        }

        public static DateTime LastDayOfMonth(this DateTime date)
        {
            return new DateTime(date.Year, date.Month, DateTime.DaysInMonth(date.Year, date.Month));
        }

        /// <summary>
        /// The Monday of the date's week.
        /// </summary>
        public static DateTime FirstDayOfWeek(this DateTime date)
        {
            int daysSinceMonday = ((int)date.DayOfWeek + 6) % 7;
            return date.Date.AddDays(-daysSinceMonday);
        }

        /// <summary>
        /// The Sunday of the date's week.
        /// </summary>
        public static DateTime LastDayOfWeek(this DateTime date)
        {
            return date.FirstDayOfWeek().AddDays(6);
        }

        /// <summary>
        /// The later of the two; a missing second value counts as earlier than any date.
        /// </summary>
        public static DateTime Max(this DateTime first, DateTime? second)
        {
            return second.HasValue && second.Value > first ? second.Value : first;
        }

        /// <summary>
        /// The earlier of the two.
        /// </summary>
        public static DateTime Min(this DateTime first, DateTime second)
        {
            return second < first ? second : first;
        }

        /// <summary>
        /// True when the value has no time of day (midnight).
        /// </summary>
        public static bool IsDateOnly(this DateTime date)
        {
            return date.TimeOfDay == TimeSpan.Zero;
        }

        public static bool IsWeekEnd(this DateTime date)
        {
            return date.DayOfWeek == DayOfWeek.Saturday || date.DayOfWeek == DayOfWeek.Sunday;
        }

        /// <summary>
        /// Monday-to-Friday days from the start date through the end date, both days counted
        /// (times of day are ignored); 0 when the end date is before the start date.
        /// </summary>
        public static int GetNumberOfWorkDays(this DateTime start, DateTime end)
        {
            DateTime first = start.Date, last = end.Date;
            if (last < first)
            {
                return 0;
            }

            int days = (int)(last - first).TotalDays + 1;
            int workDays = days / 7 * 5;
            for (DateTime d = first.AddDays(days / 7 * 7); d <= last; d = d.AddDays(1))
            {
                if (!d.IsWeekEnd())
                {
                    workDays++;
                }
            }

            return workDays;
        }
    }
}
