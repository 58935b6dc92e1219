using System;

namespace Nortavex.Business.Recurrence
{
    /// <summary>
    /// Daily pattern: an occurrence every Interval days from the start date.
    /// </summary>
    public sealed class DailyRecurrence : Recurrence
    {
        public DailyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime)
            : base(startDate, interval, startTime, endTime)
        {
        }

        public DailyRecurrence(System.DateTime startDate, System.DateTime endDate, int interval, TimeSpan startTime, TimeSpan endTime)
            : base(startDate, endDate, interval, startTime, endTime)
        {
        }

        public DailyRecurrence(System.DateTime startDate, int interval, TimeSpan startTime, TimeSpan endTime, int numberOfOccurrences)
            : base(startDate, interval, startTime, endTime, numberOfOccurrences)
        {
        }

        /// <summary>
        /// Index 1 is the start date itself; each further index lies Interval days later.
        /// </summary>
        public override DateTime CalculateOccurrenceDate(int OccurrenceIndex)
        {
            AssertOccurrenceIndexInRange(OccurrenceIndex);
            return this.StartDate.AddDays((double)this.Interval * (OccurrenceIndex - 1));
        }

        /// <summary>
        /// Days part-way through an interval share the index of the occurrence before them.
        /// </summary>
        protected override int CalculateOccurrenceIndexInternal(DateTime OccurrenceDate)
        {
            return (OccurrenceDate.Date - this.StartDate).Days / this.Interval + 1;
        }

        override protected DateTime GetNextDate(System.DateTime CurrentDate)
        {
            return CurrentDate.AddDays(this.Interval);
        }

        public override PatternType PatternType
        {
            get
            {
                return PatternType.Daily;
            }
        }
    }
}
