/*
 * Yearly pattern whose date in each year is a relative rule inside the chosen month, such as the
 * last Friday of November. YearlyRecurrenceBase handles the year stepping and asks
 * CalculateOccurenceDateInYear for the date in each year. That method delegates to
 * RecurrenceUtils.GetRuleDate. The day and weekday choices also take part in the sameness and
 * difference checks.
 */
using System;

namespace Nortavex.Business.Recurrence
{
    public sealed class RelativeYearlyRecurrence : YearlyRecurrenceBase
    {
        private DayChoice dayChoice;

        private WeekdayChoice weekdayChoice;

        public RelativeYearlyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, DayChoice dayChoice, WeekdayChoice weekdayChoice, int month)
            : base(startDate, interval, startTime, endTime, month)
        {
            this.InitDayAndWeekdayChoice(dayChoice, weekdayChoice);
        }

        public RelativeYearlyRecurrence(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime, DayChoice dayChoice, WeekdayChoice weekdayChoice, int month)
            : base(startDate, endDate, interval, startTime, endTime, month)
        {
            this.InitDayAndWeekdayChoice(dayChoice, weekdayChoice);
        }

        public RelativeYearlyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences, DayChoice dayChoice, WeekdayChoice weekdayChoice, int month)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences, month)
        {
            this.InitDayAndWeekdayChoice(dayChoice, weekdayChoice);
        }

        /// <summary>
        /// Shared by all three constructors, after the base has validated the start, interval and
        /// end.
        /// </summary>
        private void InitDayAndWeekdayChoice(DayChoice dayChoice, WeekdayChoice weekdayChoice)
        {
            this.dayChoice = dayChoice;
            this.weekdayChoice = weekdayChoice;
        }

        /// <summary>
        /// Recurrences of other types are never the same as this one.
        /// </summary>
        public override bool IsSame(Recurrence OtherRecurrence)
        {
            RelativeYearlyRecurrence other = OtherRecurrence as RelativeYearlyRecurrence;
            // Month is compared by the YearlyRecurrenceBase.IsSame call; this line adds the two
            // choices.
            return base.IsSame(OtherRecurrence) && other != null && this.dayChoice == other.dayChoice && this.weekdayChoice == other.weekdayChoice;

        }

        public DayChoice DayChoice
        {
            get
            {
                return this.dayChoice;
            }
            // The setters are not validated and change every occurrence date computed afterwards.
            set
            {
                this.dayChoice = value;
            }
        }

        public WeekdayChoice WeekdayChoice
        {
            get
            {
                return this.weekdayChoice;
            }
            set
            {
                this.weekdayChoice = value;
            }
        }

        protected override System.DateTime CalculateOccurenceDateInYear(int year)
        {
            // Example: November with Last and Friday in 2024 gives the 29th, since the 30th is a
            // Saturday.
            return RecurrenceUtils.GetRuleDate(year, this.Month, this.WeekdayChoice, this.DayChoice);
        }

        public override RecurrenceDifferences GetDifferences(object obj)
        {
            RecurrenceDifferences diffsBase = base.GetDifferences(obj);
            if (diffsBase != RecurrenceDifferences.None)
            {
                return diffsBase;
            }

            // Recurrence.GetDifferences has already returned PatternType for any other runtime
            // type, so the cast yields this type here.
            RelativeYearlyRecurrence newPattern = obj as RelativeYearlyRecurrence;

            // Month is compared here because the base difference check leaves it out; any mismatch
            // in the pattern fields gives PatternTypeSpecific.
            if (this.Month != newPattern.Month)
                return RecurrenceDifferences.PatternTypeSpecific;

            if (this.DayChoice != newPattern.DayChoice)
                return RecurrenceDifferences.PatternTypeSpecific;

            if (this.WeekdayChoice != newPattern.WeekdayChoice)
                return RecurrenceDifferences.PatternTypeSpecific;

            return RecurrenceDifferences.None;
        }
    }
}
