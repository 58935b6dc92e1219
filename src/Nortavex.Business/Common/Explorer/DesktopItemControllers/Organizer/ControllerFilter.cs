/*
 * Builds SQL conditions on Activity_DateStart for today, this week, next week and everything
 * after, plus a fixed row cap of 100. Weeks start on the current culture's first day of the week.
 * All bounds are whole days, rendered by the portal's DB helper and computed once when the object
 * is constructed.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.Organizer
{
    internal class ControllerFilter
    {
        private const int NumberOfDaysInWeek = 7;

        public IDictionary<DateRangeFilter, string> DateSqlConditions { get; }
        public int TopRestriction => 100;

        public ControllerFilter(Portal portal)
        {
            var today = DateTime.Today;

            var firstDayOfWeekNumber = (int)Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek;
            var currentDayOfWeekNumber = (int)today.DayOfWeek;
            // Zero or a negative value means the week start is that many days back; a positive
            // value would point into the future, so seven is subtracted. With Monday first (1) and
            // today Sunday (0), the difference is 1 and becomes -6, which reaches the Monday six
            // days earlier.
            var daysToSubtractToReachFirstDateOfWeek = firstDayOfWeekNumber - currentDayOfWeekNumber;

            if (daysToSubtractToReachFirstDateOfWeek > 0)
            {
                daysToSubtractToReachFirstDateOfWeek -= NumberOfDaysInWeek;
            }

            var firstDateOfWeek = today.AddDays(daysToSubtractToReachFirstDateOfWeek);

            // Ranges are half-open, with the start inclusive and the end exclusive. Today has only
            // an end bound, so it matches every activity before tomorrow, past ones included.
            // LaterNextWeek has only a start bound.
            DateSqlConditions = new Dictionary<DateRangeFilter, string>
            {
                { DateRangeFilter.Today, GetDateSqlCondition( null, today.AddDays(1) ) },
                { DateRangeFilter.ThisWeek, GetDateSqlCondition( firstDateOfWeek, firstDateOfWeek.AddDays(NumberOfDaysInWeek) ) },
                { DateRangeFilter.NextWeek, GetDateSqlCondition( firstDateOfWeek.AddDays(NumberOfDaysInWeek), firstDateOfWeek.AddDays(NumberOfDaysInWeek*2) ) },
                { DateRangeFilter.LaterNextWeek, GetDateSqlCondition( firstDateOfWeek.AddDays(NumberOfDaysInWeek*2), null ) },
            };
            // Joins whichever bounds are present with AND; with both bounds null it throws, which
            // none of the four entries above can trigger.
            string GetDateSqlCondition(DateTime? start, DateTime? end)
            {
                var startExpression = start.HasValue ? $"Activity_DateStart >= {portal.DBHelper.GetTimeStamp(start.Value, Microsoft.VisualBasic.DateFormat.ShortDate)}" : null;
                var endExpression = end.HasValue ? $"Activity_DateStart < {portal.DBHelper.GetTimeStamp(end.Value, Microsoft.VisualBasic.DateFormat.ShortDate)}" : null;

                if (start.HasValue && end.HasValue)
                {
                    return $"({startExpression} AND {endExpression})";
                }
                else if (start.HasValue)
                {
                    return startExpression;
                }
                else if (end.HasValue)
                {
                    return endExpression;
                }

                throw new ArgumentException("At least one of the start and end dates should be defined");
            }
        }
    }
}
