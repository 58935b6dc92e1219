using System;

namespace Nortavex.Utils
{
    /// <summary>
    /// Date helpers. Results are dates without a time of day; weeks run Monday to Sunday.
    /// </summary>
    public static class DateTimeExtensions
    {
        /// <summary>
        /// The value has no time of day (it is midnight).
        /// </summary>
        public static bool IsDateOnly(this DateTime date)
        {
            return date.TimeOfDay == TimeSpan.Zero;
        }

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
        public static DateTime Max(DateTime first, DateTime? second)
        {
            return second.HasValue && second.Value > first ? second.Value : first;
        }
    }
}
