using System;

namespace Nortavex.Business.Recurrence
{
    /// <summary>
    /// Monthly patterns that fall once a month every Interval months; subclasses decide the day
    /// within that month.
    /// </summary>
    public abstract class MonthlyRecurrenceBase : Recurrence
    {
        abstract protected DateTime CalculateOccurenceDateInMonth(int year, int month);

        public MonthlyRecurrenceBase(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime)
            : base(startDate, interval, startTime, endTime)
        {
        }

        public MonthlyRecurrenceBase(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime)
            : base(startDate, endDate, interval, startTime, endTime)
        {
        }

        public MonthlyRecurrenceBase(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences)
        {
        }

        /// <summary>
        /// Index 1 is the first monthly date on or after StartDate; each further index lies
        /// Interval months later, with the day recomputed for that month.
        /// </summary>
        public override DateTime CalculateOccurrenceDate(int OccurrenceIndex)
        {
            AssertOccurrenceIndexInRange(OccurrenceIndex);

            DateTime startMonth = new DateTime(this.StartDate.Year, this.StartDate.Month, 1);
            DateTime calculatedDate = this.CalculateOccurenceDateInMonth(startMonth.Year, startMonth.Month);
            if (calculatedDate < this.StartDate)
            {
                startMonth = startMonth.AddMonths(1);
            }

            DateTime targetMonth = startMonth.AddMonths(this.Interval * (OccurrenceIndex - 1));
            return CalculateOccurenceDateInMonth(targetMonth.Year, targetMonth.Month);
        }

        protected override int CalculateOccurrenceIndexInternal(DateTime OccurrenceDate)
        {
            int monthsFromStart = (OccurrenceDate.Year - this.StartDate.Year) * 12 + OccurrenceDate.Month - this.StartDate.Month;
            // When the date in the start month lies before StartDate, the first occurrence is a
            // month later, so the months are counted from there.
            if (CalculateOccurenceDateInMonth(this.StartDate.Year, this.StartDate.Month) < this.StartDate)
            {
                monthsFromStart--;
            }
            return monthsFromStart / this.Interval + 1;
        }

        override protected DateTime GetNextDate(System.DateTime CurrentDate)
        {
            // Only the month of the shifted date is used; the day is recomputed by the rule for
            // that month.
            CurrentDate = CurrentDate.AddMonths(Interval);
            return this.CalculateOccurenceDateInMonth(CurrentDate.Year, CurrentDate.Month);
        }

        public override PatternType PatternType
        {
            get
            {
                return PatternType.Monthly;
            }
        }
    }
}
