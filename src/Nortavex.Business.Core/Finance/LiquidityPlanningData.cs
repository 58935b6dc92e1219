/*
 * Holds the inputs for a liquidity plan and splits its date span into consecutive week intervals.
 * SetDates snaps the start to FirstDayOfWeek and the end to LastDayOfWeek, then rebuilds the
 * weeks; Weeks rebuilds them lazily only while the list is empty.
 */
using System;
using System.Collections.Generic;
using Nortavex.Utils;

namespace Nortavex.Business.Finance
{
    public class LiquidityPlanningData
    {
        private readonly List<DateTimeInterval> weekRanges = new List<DateTimeInterval>();

        public decimal LiquidityAtStartingPoint { get; set; }

        public long CompanyId { get; set; }

        public long ChartOfAccountsId { get; set; }
        
        public DateTime DateFrom { get; private set; }

        public DateTime DateUntil { get; private set; }  

        public int BufferDays { get; set; }

        public int AvgFulfillmentDays { get; set; }

        public int AvgDelayBetweenFulfillmentAndPaymentsDays { get; set; }

        public decimal EstimatedVAT { get; set; }
        
        public List<DateTimeInterval> Weeks
        {
            get
            {
                // An empty list is rebuilt on every read, so a span with DateUntil before DateFrom
                // recomputes to nothing each time.
                if (this.weekRanges.Count == 0) InitWeekRanges();
                return this.weekRanges;
            }
        }

        public void SetDates(DateTimeInterval dateTimeInterval)
        {
            this.DateFrom = dateTimeInterval.Start.FirstDayOfWeek();
            this.DateUntil = dateTimeInterval.End.LastDayOfWeek();
            InitWeekRanges();
        }

        private void InitWeekRanges()
        {
            this.weekRanges.Clear();
            var start = this.DateFrom;
            while (start <= DateUntil)
            {
                // Each week runs from start to its LastDayOfWeek, and the next one starts on the
                // following day.
                var end = start.LastDayOfWeek();
                this.weekRanges.Add(new DateTimeInterval(start, end));
                start = end.AddDays(1);
            }
        }
    }
}
