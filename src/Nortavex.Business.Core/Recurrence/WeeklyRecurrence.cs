/*
 * Weekly recurrence: occurrences fall on the chosen weekdays of every Interval-th week, weeks
 * running Monday to Sunday and counted from the week of the first matching day. Index-to-date and
 * date-to-index share one scheme: walk the first week day by day, jump whole blocks of Interval
 * weeks arithmetically, then walk one more week. GetNextDate instead steps day by day and skips
 * Interval-1 weeks at each Monday. Start date, interval and times come from the Recurrence base.
 */
using System;
using System.Linq;

namespace Nortavex.Business.Recurrence
{
    public sealed class WeeklyRecurrence : Recurrence
    {
        /// <summary>
        /// Every constructor replaces this with the caller's collection, kept by reference, so
        /// later changes to that collection alter the pattern.
        /// </summary>
        private DayOfWeekCollection daysOfTheWeek = new DayOfWeekCollection();

        public WeeklyRecurrence(DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, DayOfWeekCollection daysOfTheWeek)
            : base(startDate, interval, startTime, endTime)
        {
            this.daysOfTheWeek = daysOfTheWeek;
        }

        public WeeklyRecurrence(DateTime startDate, DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime, DayOfWeekCollection daysOfTheWeek)
            : base(startDate, endDate, interval, startTime, endTime)
        {
            this.daysOfTheWeek = daysOfTheWeek;
        }

        public WeeklyRecurrence(DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences, DayOfWeekCollection daysOfTheWeek)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences)
        {
            this.daysOfTheWeek = daysOfTheWeek;
        }

        /// <summary>
        /// Recurrences that are not weekly are never the same as this one. Days are compared by
        /// their comma-joined text, so their order matters.
        /// </summary>
        public override bool IsSame(Recurrence OtherRecurrence)
        {
            WeeklyRecurrence r = OtherRecurrence as WeeklyRecurrence;

            return base.IsSame(OtherRecurrence) && r != null &&
                   this.daysOfTheWeek.ToString(",") == r.daysOfTheWeek.ToString(",");
        }

        public DayOfWeekCollection DaysOfTheWeek
        {
            get { return this.daysOfTheWeek; }
        }

        public override DateTime CalculateOccurrenceDate(int index)
        {
            if (Interval <= 0)
            {
                throw new InvalidOperationException("Interval should be a positive integer value");
            }

            // Indices start at 1: index 1 is the first chosen weekday on or after StartDate.
            if (index <= 0)
            {
                throw new ArgumentOutOfRangeException("Occurrence index should be a positive integer value!");
            }
            
            if (!DaysOfTheWeek.Any())
            {
                throw new InvalidOperationException(string.Format("Weekly pattern requires at least one week day. Recurrence start date [{0:yyyy-MM-dd}]", StartDate));
            }

            this.AssertOccurrenceIndexInRange(index);

            return GetOccurrenceDateByIndex(Interval, StartDate, index, this.DaysOfTheWeek);
        }

        protected override int CalculateOccurrenceIndexInternal(DateTime occurrenceDate)
        {
            if (Interval <= 0)
            {
                throw new InvalidOperationException("Interval should be a positive integer value");
            }

            if (StartDate > occurrenceDate)
            {
                throw new ArgumentOutOfRangeException("end date should not be before the start date!");
            }

            if (!DaysOfTheWeek.Any())
            {
                throw new InvalidOperationException("Weekly pattern requires at least one week day");
            }

            // Counts chosen days from StartDate through occurrenceDate inclusive, which equals the
            // index when occurrenceDate is itself an occurrence.
            return GetNumberOfOccurrencesUntilDate(Interval, StartDate, occurrenceDate, DaysOfTheWeek);
        }

        protected override DateTime GetNextDate(DateTime CurrentDate)
        {
            // Without a chosen day the loop below would never find a match and never end.
            if (DaysOfTheWeek.Count == 0)
            {
                throw new InvalidOperationException("Weekly pattern requires at least one week day");
            }

            DateTime dt = CurrentDate;

            do
            {
                dt = dt.AddDays(1);
                // Crossing into a new week jumps Interval-1 further weeks: with Interval 2 and
                // days Monday and Wednesday, the step after Wednesday walks Thursday to Sunday,
                // and the following Monday moves one more week ahead and matches.
                if (dt.DayOfWeek == DayOfWeek.Monday)
                {
                    dt = dt.AddDays(7 * (Interval - 1));
                }
            }
            while (!DaysOfTheWeek.Contains(dt.DayOfWeek));

            return dt;
        }

        /// <summary>
        /// Calculates occurrence date by numeric index using startDate,
        /// interval and collection of week days for the recurrence
        /// </summary>
        /// <param name="interval">Number of weeks between recurring weeks</param>
        /// <param name="startDate">Recurrence start date - the first occurrence</param>
        /// <param name="index">the occurrence to calculate results date for</param>
        /// <param name="weekdays">Defines week days for the recurrence to match</param>
        private static DateTime GetOccurrenceDateByIndex(int interval, DateTime startDate, int index, DayOfWeekCollection weekdays)
        {
            DateTime dt = startDate.Date;
            int res = 0;

            while (true)
            {
                // If no chosen day remains in the start week, res is still 0 at Sunday and the
                // walk carries on into the next week, which then counts as the first active week.
                if (weekdays.Any(x => dt.DayOfWeek == x))
                    res++;

                if (res >= index)
                    return dt;

                if (dt.DayOfWeek == DayOfWeek.Sunday && res > 0)
                    break;

                dt = dt.AddDays(1).Date;
            }

            // Full weeks of occurrences to skip, leaving at least one for the final walk;
            // weekdays.Count serves as occurrences per week. Example: days Monday and Friday,
            // start Wednesday, Interval 2, index 4: the first week gives res 1 on Friday, k =
            // (4-1-1)/2 = 1, so res becomes 3 and dt moves two weeks ahead.
            int k = (index - res - 1)/weekdays.Count;
            if (k > 0)
            {
                res += weekdays.Count*k;
                dt = dt.AddDays(7*interval*k);
            }

            // From that Sunday to the next Monday, then past the Interval-1 idle weeks; in the
            // example this lands on the Monday four weeks after the start week's Monday, where res
            // reaches 4 and that Monday is returned.
            dt = dt.AddDays(1).Date;

            if (interval > 1)
                dt = dt.AddDays(7*(interval - 1));

            while (true)
            {
                if (weekdays.Any(x => dt.DayOfWeek == x))
                    res++;

                if (res >= index)
                    return dt;

                if (dt.DayOfWeek == DayOfWeek.Sunday && res > 0)
                    break;

                dt = dt.AddDays(1).Date;
            }

            throw new InvalidOperationException(
                string.Format(
                    "Occurence date reached value [{0:yyyy-MM-dd}]. Expected index [{1}], actual [{2}]", dt, index, res));
        }

        /// <summary>
        /// Calculates number of Occurrences by endDate using startDate,
        /// interval and collection of week days for the recurrence
        /// </summary>
        /// <param name="interval">Number of weeks between recurring weeks</param>
        /// <param name="startDate">Recurrence startDate</param>
        /// <param name="untilDate">The latest date to include recurrence occurrences until</param>
        /// <param name="weekdays">Defines week days for the recurrence to match. At least one day of week must be supplied </param>
        private static int GetNumberOfOccurrencesUntilDate(int interval, DateTime startDate, DateTime untilDate, DayOfWeekCollection weekdays)
        {
            startDate = startDate.Date;
            untilDate = untilDate.Date;
            int res = 0;

            while (true)
            {
                // Returns early when untilDate falls inside the first week walked; an untilDate
                // before startDate gives 0.
                if (startDate > untilDate)
                    return res;

                if (weekdays.Any(x => startDate.DayOfWeek == x))
                    res++;

                if (startDate.DayOfWeek == DayOfWeek.Sunday && res > 0)
                    break;

                startDate = startDate.AddDays(1).Date;
            }

            startDate = startDate.AddDays(1).Date;

            // Whole Interval blocks between the Monday after the first week and untilDate, each
            // ending in one active week. If untilDate was the Sunday just walked, the difference
            // is -1, truncating division gives 0, and the loop below returns at once.
            int k = (int)untilDate.Subtract(startDate).TotalDays/(7*interval);
            if (k > 0)
            {
                res += weekdays.Count*k;
                startDate = startDate.AddDays(7*interval*k);
            }

            // Skips the idle weeks of the next block so the final walk covers only an active week.
            if (interval > 1)
                startDate = startDate.AddDays(7*(interval - 1));

            while (true)
            {
                if (startDate > untilDate)
                    return res;

                if (weekdays.Any(x => startDate.DayOfWeek == x))
                    res++;

                // No res > 0 condition here: the block arithmetic already placed the walk in an
                // active week, which ends at Sunday.
                if (startDate.DayOfWeek == DayOfWeek.Sunday)
                    break;

                startDate = startDate.AddDays(1).Date;
            }

            return res;
        }

        public override PatternType PatternType
        {
            get { return PatternType.Weekly; }
        }

        public override RecurrenceDifferences GetDifferences(object obj)
        {
            RecurrenceDifferences ret = base.GetDifferences(obj);
            if (ret != RecurrenceDifferences.None) return ret;

            var other = obj as WeeklyRecurrence;
            // SequenceEqual compares in order, so the same days listed in another order report
            // PatternTypeSpecific, just as IsSame treats them as different.
            if (!this.DaysOfTheWeek.SequenceEqual(other.DaysOfTheWeek))
            {
                return RecurrenceDifferences.PatternTypeSpecific;
            }

            return RecurrenceDifferences.None;
        }
    }

}
