/*
 * Monthly pattern that falls on a fixed day number, moving to the month's last day when that day
 * does not exist in a month. The base class supplies the month stepping and asks
 * CalculateOccurenceDateInMonth for the date in each month. This class adds the day to the
 * sameness and difference checks.
 */
using System;

namespace Nortavex.Business.Recurrence
{
    public sealed class MonthlyRecurrence : MonthlyRecurrenceBase
    {
        /// <summary>
        /// Day of the month; values past a month's length are clamped when a date is computed, not
        /// when the value is set.
        /// </summary>
        private int day;

        public MonthlyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int day)
            : base(startDate, interval, startTime, endTime)
        {
            this.day = day;
        }

        public MonthlyRecurrence(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime, int day)
            : base(startDate, endDate, interval, startTime, endTime)
        {
            this.day = day;
        }

        public MonthlyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences, int day)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences)
        {
            this.day = day;
        }

        /// <summary>
        /// Recurrences of other types are never the same as this one.
        /// </summary>
        public override bool IsSame(Recurrence OtherRecurrence)
        {
            MonthlyRecurrence other = OtherRecurrence as MonthlyRecurrence;
            return base.IsSame(OtherRecurrence) && other != null && this.day == other.day;
        }

        public int Day
        {
            get
            {
                return this.day;
            }
            set
            {
                this.day = value;
            }
        }

        /// <summary>
        /// Day 31 gives the 30th in a 30-day month and the 28th in February 2023; a day below 1
        /// reaches the DateTime constructor and throws ArgumentOutOfRangeException.
        /// </summary>
        override protected System.DateTime CalculateOccurenceDateInMonth(int year, int month)
        {
            if (this.Day <= DateTime.DaysInMonth(year, month))
            {
                return new DateTime(year, month, this.Day);
            }
            else
            {
                return new DateTime(year, month, DateTime.DaysInMonth(year, month));
            }
        }

        public override RecurrenceDifferences GetDifferences(object obj)
        {
            RecurrenceDifferences diffsBase = base.GetDifferences(obj);
            if (diffsBase != RecurrenceDifferences.None)
            {
                return diffsBase;
            }

            MonthlyRecurrence newPattern = obj as MonthlyRecurrence;
                        
            // Only the day is compared here; every other difference is whatever the base
            // comparison already reported.
            if (this.Day != newPattern.Day)
                return RecurrenceDifferences.PatternTypeSpecific;

            return RecurrenceDifferences.None;
        }
    }
}
