/*
 * Computes a yearly date from a stored day number in the base class's month. YearlyRecurrenceBase
 * handles stepping through the years and calls CalculateOccurenceDateInYear once for each year it
 * visits. IsSame and GetDifferences add Month and Day to the base comparisons.
 */
using System;

namespace Nortavex.Business.Recurrence
{
    /// <summary>
    /// Yearly pattern on a fixed day of the configured month.
    /// </summary>
    public sealed class YearlyRecurrence : YearlyRecurrenceBase
    {
        /// <summary>
        /// The day is not checked on construction. A value below 1 throws only later, from new
        /// DateTime, when a date is first computed.
        /// </summary>
        private int day;

        public YearlyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int day, int month)
            : base(startDate, interval, startTime, endTime, month)
        {
            this.day = day;            
        }

        public YearlyRecurrence(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime, int day, int month)
            : base(startDate, endDate, interval, startTime, endTime, month)
        {
            this.day = day;
        }

        public YearlyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences, int day, int month)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences, month)
        {
            this.day = day;
        }

        public override bool IsSame(Recurrence OtherRecurrence)
        {
            YearlyRecurrence other = OtherRecurrence as YearlyRecurrence;
            // base.IsSame already returns false for another type or a different day, because
            // GetDifferences reports PatternType or PatternTypeSpecific and IsSame masks only
            // StopDate.
            return base.IsSame(OtherRecurrence) && other != null && this.day == other.day;
        }

        public int Day
        {
            get
            {
                return this.day;
            }
            // Dates are computed on demand, so changing Day moves every occurrence, including
            // EffectiveEndDate.
            set
            {
                this.day = value;
            }
        }

        /// <summary>
        /// A day past the month's length is clamped to the last day. Example: day 30 in February
        /// 2024 gives February 29, and in 2023 gives February 28.
        /// </summary>
        override protected System.DateTime CalculateOccurenceDateInYear(int year)
        {
            if (this.Day <= DateTime.DaysInMonth(year, this.Month))
            {
                return new DateTime(year, this.Month, this.Day);
            }
            else
            {
                return new DateTime(year, this.Month, DateTime.DaysInMonth(year, this.Month));
            }
        }

        public override RecurrenceDifferences GetDifferences(object obj)
        {
            RecurrenceDifferences diffsBase = base.GetDifferences(obj);
            if (diffsBase != RecurrenceDifferences.None)
            {
                return diffsBase;
            }

            // Base GetDifferences already returned PatternType for other types, so this cast
            // yields a non-null pattern here.
            YearlyRecurrence newPattern = obj as YearlyRecurrence;

            // A Month change is found before a Day change, and both report the same
            // PatternTypeSpecific flag.
            if (this.Month != newPattern.Month)
                return RecurrenceDifferences.PatternTypeSpecific;

            if (this.Day != newPattern.Day)
                return RecurrenceDifferences.PatternTypeSpecific;

            return RecurrenceDifferences.None;
        }
    }
}
