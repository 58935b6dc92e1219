/*
 * Base for date-based repeating patterns. It holds the start date, interval, daily start and end
 * times, and an optional end given either as an end date or as an occurrence count, never both.
 * Subclasses supply three primitives: an index-to-date mapping, a date-to-index mapping and a step
 * to the next date. On these the class builds range checks, the effective end, occurrence listing
 * over a window, the next occurrence and equality through GetDifferences. The end setters,
 * SetNoEndDate and Create each clear the other end field so the two stay exclusive.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace Nortavex.Business.Recurrence
{
    [JsonConverter(typeof(RecurrencePatternJsonConverter))]
    public abstract class Recurrence : IEquatable<Recurrence>
    {
        /// <summary>
        /// Maps a 1-based occurrence index to the date of that occurrence.
        /// </summary>
        abstract public DateTime CalculateOccurrenceDate(int OccurrenceIndex);

        /// <summary>
        /// Maps a date to an occurrence index without range checks; the public
        /// CalculateOccurrenceIndex adds them.
        /// </summary>
        abstract protected int CalculateOccurrenceIndexInternal(DateTime OccurrenceDate);

        /// <summary>
        /// Steps from one occurrence date to the next.
        /// </summary>
        abstract protected DateTime GetNextDate(DateTime currentDate);

        abstract public PatternType PatternType { get; }

        private DateTime startDate;

        /// <summary>
        /// Set only when the pattern ends after a count; null together with a null endDate means
        /// the pattern never ends.
        /// </summary>
        private Nullable<int> numberOfOccurrences;

        private Nullable<DateTime> endDate;

        private TimeSpan startTime;

        private TimeSpan endTime;

        private int interval = 1;

        public Recurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime)
        {
            if (interval < 1) { throw new ArgumentOutOfRangeException("interval", "The interval must be greater than or equal to 1."); }
            this.interval = interval;
            // Only the date part is kept; the time of day comes from startTime and endTime.
            this.startDate = startDate.Date;
            this.startTime = startTime;
            this.endTime = endTime;
        }

        public Recurrence(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime)
            : this(startDate, interval, startTime, endTime)
        {

            // The comparison uses the raw arguments before truncation, so an end on the start day
            // but at an earlier clock time is rejected.
            if (endDate < startDate) { throw new ArgumentOutOfRangeException("endDate", "The end date must be later than or equal to start date."); }
            this.endDate = endDate.Date;
            this.numberOfOccurrences = null;
        }

        public Recurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences)
            : this(startDate, interval, startTime, endTime)
        {
            if (numberOfOccurrences < 1) { throw new ArgumentOutOfRangeException("numberOfOccurrences", "The number of occurences must be greater than or equal to 1."); }
            this.numberOfOccurrences = numberOfOccurrences;
            this.endDate = null;
        }

        public DateTime StartDate
        {
            get
            {
                return this.startDate;
            }
        }

        public Nullable<int> NumberOfOccurrences
        {
            get
            {
                return this.numberOfOccurrences;
            }
            set
            {
                if (!value.HasValue)
                {
                    this.numberOfOccurrences = null;
                    this.endDate = null;
                    return;
                }

                if (value < 1)
                    throw new ArgumentException("NumberOfOccurrences must be greater than 0");

                this.numberOfOccurrences = value;
                this.endDate = null;
                return;
            }
        }

        public Nullable<DateTime> EndDate
        {
            get
            {
                return this.endDate;
            }
            set
            {
                // DateTime.MinValue is treated like null and removes both end settings; any other
                // value replaces an occurrence count.
                if (!value.HasValue || value == DateTime.MinValue)
                {
                    this.numberOfOccurrences = null;
                    this.endDate = null;
                    return;
                }

                this.endDate = value.Value.Date;
                this.numberOfOccurrences = null;
            }
        }

        public TimeSpan EndTime
        {
            get
            {
                return endTime;
            }
        }

        public TimeSpan StartTime
        {
            get
            {
                return startTime;
            }
        }

        public bool NoEndDate
        {
            get
            {
                return !this.endDate.HasValue && !this.numberOfOccurrences.HasValue;
            }
        }

        public void SetNoEndDate()
        {
            this.endDate = null;
            this.numberOfOccurrences = null;
        }

        public int Interval
        {
            get
            {
                return this.interval;
            }
        }

        public Nullable<DateTime> EffectiveEndDate
        {
            get
            {
                if (this.NoEndDate)
                {
                    return null;
                }
                else
                {
                    if (this.EndDate == null)
                    {
                        // With a count, the end is the date of the last counted occurrence, for
                        // example the third one for a count of 3.
                        return this.CalculateOccurrenceDate(this.numberOfOccurrences.Value);
                    }
                    else
                    {
                        // With an end date, the end snaps to the occurrence at the index the
                        // subclass computes for that date, which need not equal the stored end
                        // date.
                        return this.CalculateOccurrenceDate(this.CalculateOccurrenceIndexInternal(this.EndDate.Value));
                    }
                }
            }
        }

        public Nullable<Int32> EffectiveNumberOfOccurrences
        {
            get
            {
                if (this.NoEndDate)
                {
                    return null;
                }
                else
                {
                    if (this.NumberOfOccurrences == null)
                    {
                        return this.CalculateOccurrenceIndexInternal(this.endDate.Value);
                    }
                    else
                    {
                        return this.numberOfOccurrences;
                    }
                }
            }
        }

        public virtual bool IsSame(Recurrence otherRecurrence)
        {
            if (otherRecurrence == null)
            {
                return false;
            }

            // Any difference flag other than StopDate makes the two recurrences differ.
            return (this.GetDifferences(otherRecurrence) & ~RecurrenceDifferences.StopDate) == RecurrenceDifferences.None;
        }

        static protected bool IsToBlock(DateTime DateToCheck, IEnumerable<DateTime> BlockedDates)
        {
            if (BlockedDates == null)
            {
                return false;
            }
            else
            {
                // Only the date part of the checked value is used, so a blocked entry carrying a
                // time of day never matches.
                return BlockedDates.Contains(DateToCheck.Date);
            }
        }

        protected void AssertOccurrenceIndexInRange(int index)
        {
            if (index < 1)
            {
                throw new ArgumentException(string.Format("Index [{0}] should be greater than 0", index));
            }

            // Open-ended recurrences accept any index of 1 or more.
            if (!this.NoEndDate)
            {
                Int32? maxIndex = this.EffectiveNumberOfOccurrences;
                if (maxIndex < index)
                {
                    throw new ArgumentException(string.Format("Index [{0}] is greater than number of occurrences [{1}] for recurrence with start date [{2:yyyy-MM-dd}]", index, maxIndex, this.startDate));
                }
            }
        }

        protected void AssertOccurrenceDateInRange(System.DateTime D)
        {
            if (D < this.startDate)
            {
                throw new ArgumentException(string.Format("Requested date [{0:yyyy-MM-dd}] is before the recurrence start date [{1:yyyy-MM-dd}]", D, this.startDate));
            }

            if (!this.NoEndDate)
            { 
                if (this.EffectiveEndDate.Value < D)
                {
                    throw new ArgumentException(string.Format("Requested date [{0:yyyy-MM-dd}] is after the recurrence end date [{1:yyyy-MM-dd}]", D, this.EffectiveEndDate.Value));
                }
            }
        }

        public int CalculateOccurrenceIndex(DateTime OccurrenceDate)
        {
            OccurrenceDate = OccurrenceDate.Date;
            // Throws ArgumentException for a date before StartDate or after the effective end.
            this.AssertOccurrenceDateInRange(OccurrenceDate);
            return CalculateOccurrenceIndexInternal(OccurrenceDate);
        }

        public List<DateTimeInterval> GetOccurrences(System.DateTime ActualStartDate, System.DateTime ActualEndDate, IEnumerable<DateTime> BlockedDates)
        {
            ActualStartDate = ActualStartDate.Date;
            ActualEndDate = ActualEndDate.Date;
            List<DateTimeInterval> occurrenceDates = new List<DateTimeInterval>();

            DateTime CalculationStartDate;
            // The window is narrowed to start no earlier than the recurrence and, below, to end no
            // later than its effective end.
            if (this.StartDate > ActualStartDate)
            {
                CalculationStartDate = this.StartDate;
            }
            else
            {
                CalculationStartDate = ActualStartDate;
            }


            DateTime CalculationEndDate;
            if (this.NoEndDate)
            {
                CalculationEndDate = ActualEndDate;
            }
            else
            {
                DateTime tmpCalculationEndDate = this.EffectiveEndDate.Value;
                if (tmpCalculationEndDate > ActualEndDate)
                {
                    CalculationEndDate = ActualEndDate;
                }
                else
                {
                    CalculationEndDate = tmpCalculationEndDate;
                }
            }

            if (CalculationEndDate < CalculationStartDate)
            {
                return occurrenceDates;
            }
            
            // The clamped start lies between StartDate and the effective end, so the range check
            // inside CalculateOccurrenceIndex passes; the index may point at an occurrence before
            // the window, and a result below 1 is raised to 1.
            Int32 idx = this.CalculateOccurrenceIndex(CalculationStartDate);
            if (idx < 1)
            {
                idx = 1;
            }

            DateTime D = CalculateOccurrenceDate(idx);
            // A first occurrence computed before StartDate is pushed one step forward.
            if (D < this.StartDate)
            {
                D = this.GetNextDate(D);
            }

            while (D <= CalculationEndDate)
            {
                // Occurrences before the requested window are reached because the index can point
                // at or before it; they are stepped over without being added.
                if (ActualStartDate <= D && D <= CalculationEndDate)
                {
                    if (!IsToBlock(D, BlockedDates))
                    {
                        // Each interval adds the daily start and end times to the occurrence date;
                        // blocked dates are skipped.
                        occurrenceDates.Add(new DateTimeInterval(D.Add(this.StartTime), D.Add(EndTime)));
                    }
                }
                D = this.GetNextDate(D);
            }

            return occurrenceDates;
        }

        public DateTimeInterval GetNextOccurrence(DateTime startDate, bool isGreaterThanStartDate)
        {
            startDate = startDate.Date;
            DateTime CalculationStartDate;
            if (this.StartDate > startDate)
            {
                CalculationStartDate = this.StartDate;
            }
            else
            {
                CalculationStartDate = startDate;
            }
            
            // Throws ArgumentException when the requested date is after the effective end; the
            // loop below is not bounded by the effective end.
            Int32 idx = this.CalculateOccurrenceIndex(CalculationStartDate);
            if (idx < 1)
            {
                idx = 1;
            }

            DateTime D = CalculateOccurrenceDate(idx);
            // With isGreaterThanStartDate true, an occurrence on the requested date itself is
            // skipped; with false, it is returned.
            while (isGreaterThanStartDate ? D <= startDate : D < startDate)
            {
                D = this.GetNextDate(D);
            }

            return new DateTimeInterval(D.Add(this.StartTime), D.Add(EndTime));
        }

        public override bool Equals(object obj)
        {
            // A non-Recurrence argument becomes null and returns false instead of reaching the
            // exception in GetDifferences.
            return Equals(obj as Recurrence);
        }

        public override int GetHashCode()
        {
            // Uses only base fields and the effective end, all of which GetDifferences compares,
            // so equal recurrences hash equally; subclass fields are left out.
            int result = this.GetType().GetHashCode() ^
                         this.interval.GetHashCode() ^
                         this.startTime.GetHashCode() ^
                         this.endTime.GetHashCode() ^
                         this.startDate.GetHashCode();
            Nullable<DateTime> effectiveEndDate = this.EffectiveEndDate;
            if (effectiveEndDate.HasValue)
                result = result ^ effectiveEndDate.Value.Date.GetHashCode();
            return result;
        }

        public bool Equals(Recurrence other)
        {
            // A null argument returns false before GetDifferences is called.
            if (other == null)
                return false;
            return (this.GetDifferences(other) == RecurrenceDifferences.None);
        }

        public virtual RecurrenceDifferences GetDifferences(object obj)
        {
            // Checks run in a fixed order and only the first difference found is returned, so the
            // result is a single flag, never a combination.
            if (this == obj)
                return RecurrenceDifferences.None;

            Recurrence other = obj as Recurrence;

            if (other == null)
            {
                // Thrown for a null argument as well as for non-Recurrence types.
                throw new ArgumentException("Cannot cast to Recurrence");
            }

            // Exact runtime types must match, so a subclass and its base differ.
            if (this.GetType() != obj.GetType())
                return RecurrenceDifferences.PatternType;

            if (this.StartDate.Date != other.StartDate.Date)
                return RecurrenceDifferences.StartDate;

            if (this.NoEndDate != other.NoEndDate)
                return RecurrenceDifferences.EndDate;
           
            // End dates are compared through the effective end, so a count-based end and a
            // date-based end on the same occurrence compare equal.
            if (!this.NoEndDate)
            {
                if (this.EffectiveEndDate.Value.Date != other.EffectiveEndDate.Value.Date)
                    return RecurrenceDifferences.EndDate;
            }

            if (this.Interval != other.Interval)
                return RecurrenceDifferences.Interval;

            if (this.StartTime != other.StartTime || this.EndTime != other.EndTime)
                return RecurrenceDifferences.TimeOfDay;

            return RecurrenceDifferences.None;
        }

        public Recurrence Clone()
        {
            // Shallow copy that also carries subclass fields such as the month or the day choices.
            return (Recurrence) this.MemberwiseClone();
        }

        public Recurrence Create(DateTime startDate, Nullable<DateTime> endDate, TimeSpan startTime, TimeSpan endTime)
        {
            Recurrence recurrence = this.Clone();
            // The start date is truncated to the date but not checked against the end date,
            // unlike the constructors.
            recurrence.startDate = startDate.Date;
            // Goes through the EndDate setter, which clears any occurrence count, so the copy ends
            // on a date or, for null, never.
            recurrence.EndDate = endDate;
            recurrence.startTime = startTime;
            recurrence.endTime = endTime;
            return recurrence;
        }
    }

    public enum RecurrenceDifferences
    {
        /// <summary>
        /// Values are distinct bits, so flags can be combined and masked as IsSame does.
        /// </summary>
        None = 0x0,
        BusinessRuleDifferent = 0x0001,
        StopDate = 0x0010,
        PatternTypeSpecific = 0x0100,
        PatternType = 0x0200,
        StartDate = 0x0400,
        EndDate = 0x0800,
        Interval = 0x1000,
        TimeOfDay = 0x2000,
        StartDateTime = 0x4000
    }
}
