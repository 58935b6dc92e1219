/*
 * Base for patterns that occur once every Interval years, with subclasses deciding the date within
 * a year. Occurrence dates, the index for a date and the step to the next date all work year by
 * year. Each recomputes the subclass's date in the target year, since a rule such as a weekday in
 * a month falls on a different day each year.
 */
using System;

namespace Nortavex.Business.Recurrence
{
    public abstract class YearlyRecurrenceBase : Recurrence
    {
        /// <summary>
        /// Not validated here; subclasses pass it to their date calculations.
        /// </summary>
        private int month;

        abstract protected DateTime CalculateOccurenceDateInYear(int year);

        public YearlyRecurrenceBase(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int month )
            : base(startDate, interval, startTime, endTime)
        {
            this.month = month;
        }

        public YearlyRecurrenceBase(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime, int month)
            : base(startDate, endDate, interval, startTime, endTime)
        {
            this.month = month;
        }

        public YearlyRecurrenceBase(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences, int month)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences)
        {
            this.month = month;
        }

        public override bool IsSame(Recurrence OtherRecurrence)
        {
            YearlyRecurrenceBase other = OtherRecurrence as YearlyRecurrenceBase;
            return base.IsSame(OtherRecurrence) && other != null && this.month == other.month;

        }

        public int Month
        {
            get
            {
                return this.month;
            }
            set
            {
                this.month = value;
            }
        }

        public override DateTime CalculateOccurrenceDate(int OccurrenceIndex)
        {
            AssertOccurrenceIndexInRange(OccurrenceIndex);

            DateTime startYear = this.StartDate;
            DateTime calculatedDate = this.CalculateOccurenceDateInYear(startYear.Year);
            // Skips years whose rule date falls before StartDate to find the first occurrence; for
            // example, a start of 15 December 2024 with a rule date of 29 November moves the first
            // occurrence to 2025.
            while (calculatedDate < this.StartDate)
            {
                startYear = startYear.AddYears(1);
                calculatedDate = this.CalculateOccurenceDateInYear(startYear.Year);
            }
            
            int yearOffset = this.Interval * (OccurrenceIndex - 1);
            // Only the year of the shifted date is used, and the date is recomputed for that year;
            // with interval 2 and index 3 from a first year of 2025, the result falls in 2029.
            startYear = calculatedDate.AddYears(yearOffset);

            return CalculateOccurenceDateInYear(startYear.Year);
        }

        protected override int CalculateOccurrenceIndexInternal(DateTime OccurrenceDate)
        {
            // When the first-year date lies before StartDate, the first occurrence is a year later
            // and years are counted from that later year.
            int firstYear = this.StartDate.Year;
            if (CalculateOccurenceDateInYear(firstYear) < this.StartDate)
            {
                firstYear++;
            }
            // Integer division happens before the value reaches the double, so years truncate
            // toward zero; from a first year of 2025 with interval 2, any date in 2028 gives index
            // 2, the 2027 occurrence. Earlier years can give an index of 1 or less, which
            // GetOccurrences and GetNextOccurrence raise to 1.
            double yearsFromStart = (OccurrenceDate.Year - firstYear)/this.Interval;
            int OccurrenceIndex = (Convert.ToInt32(yearsFromStart) + 1);
            return OccurrenceIndex;
        }

        override protected DateTime GetNextDate(System.DateTime CurrentDate)
        {
            // Only the year is kept from the shifted date; the rule is reapplied in that year.
            CurrentDate = CurrentDate.AddYears(Interval);
            return this.CalculateOccurenceDateInYear(CurrentDate.Year);
        }

        public override PatternType PatternType
        {
            get
            {
                return PatternType.Yearly;
            }
        }
    }
}
