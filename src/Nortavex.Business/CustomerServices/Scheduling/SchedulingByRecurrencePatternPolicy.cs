using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <summary>
    /// Scheduling policy based on <see cref="OblaTec.BusinessSuite.RecurrencePattern"/>
    /// </summary>
    public class SchedulingByRecurrencePatternPolicy : ISchedulingPolicy
    {
        /// <summary>
        /// The recurrence to base policy on
        /// </summary>
        public Recurrence.Recurrence Recurrence { get; set; }
        
        /// <summary>
        /// Last occurrence date
        /// </summary>
        public DateTime? LastOccurrenceDate { get; set; }

        /// <inheritdoc/>
        public IReadOnlyList<OccurrenceDateAndIndex> GetOccurrences(DateTime startDate, DateTime endDate)
        {
            // A service schedule blocks no dates. Each occurrence's index is calculated from its start date, so the same date always
            // gives the same index.
            return Recurrence.GetOccurrences(startDate, endDate, Array.Empty<DateTime>()).Select(occurrence =>
            {
                int index = Recurrence.CalculateOccurrenceIndex(occurrence.Start);
                return new OccurrenceDateAndIndex(occurrence.Start, index);
            }).ToList();
        }

        /// <inheritdoc/>
        public OccurrenceDateAndIndex GetNextOccurrence(DateTime startDate, bool excludeExisting)
        {
            // When there is a last occurrence and excludeExisting is set, the search starts from
            // that date. The flag tells the recurrence about this, presumably so that the last
            // date itself is not returned again.
            bool isParamsSet = false;
            if (excludeExisting)
            {
                if (this.LastOccurrenceDate != null)
                {
                    startDate = this.LastOccurrenceDate.Value;
                    isParamsSet = true;
                }
            }

            DateTime occurrenceDate = Recurrence.GetNextOccurrence(startDate, isParamsSet).Start;
            // The end date is compared by calendar day, so an occurrence on the end day itself is
            // still kept.
            if (Recurrence.EffectiveEndDate.HasValue)
            {
                if (occurrenceDate.Date > Recurrence.EffectiveEndDate.Value.Date)
                {
                    return null;
                }
            }
            int occurrenceIndex = Recurrence.CalculateOccurrenceIndex(occurrenceDate);
            return new OccurrenceDateAndIndex(occurrenceDate, occurrenceIndex);

        }
    }
}
