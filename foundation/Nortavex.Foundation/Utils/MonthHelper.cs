using System;

namespace Nortavex.Utils
{
    /// <summary>
    /// The months of the year by their short names, numbered 1 (Jan) to 12 (Dec).
    /// </summary>
    public enum MonthShort
    {
        Jan = 1,
        Feb,
        Mar,
        Apr,
        May,
        Jun,
        Jul,
        Aug,
        Sep,
        Oct,
        Nov,
        Dec
    }

    public static class MonthHelper
    {
        /// <summary>
        /// Whether the month of the year (1 to 12) falls into the period from dateFrom to dateTo,
        /// which may run over a year's end (April to March of the next year holds all months from
        /// April). A period of a year or more holds every month; an empty one none.
        /// </summary>
        public static bool IsMonthInPeriod(int month, DateTime dateFrom, DateTime dateTo)
        {
            var current = new DateTime(dateFrom.Year, dateFrom.Month, 1);
            var last = new DateTime(dateTo.Year, dateTo.Month, 1);
            for (var i = 0; i < 12 && current <= last; i++)
            {
                if (current.Month == month)
                {
                    return true;
                }

                current = current.AddMonths(1);
            }

            return false;
        }
    }
}
