/*
 * Supplies fixed minute choices for reminders and for pre- and post-processing, backed by two
 * static arrays. Reminder values are also offered as TimeSpans.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Common
{
    public class TimeIntervalValueProvider : ITimeIntervalValueProvider
    {
        /// <summary>
        /// Ascending offsets from 0 to 4320 minutes. After 1440 (one day), 24 * 60 * 3 gives 4320,
        /// which is three days.
        /// </summary>
        private static readonly int[] reminderMinutes =
            new int[] { 0, 1, 5, 10, 15, 20, 30, 45, 60, 90, 120, 180, 240, 360, 480, 1440, 24 * 60 * 3 };
        /// <summary>
        /// Uses the same steps as the reminder list but stops at 480 minutes. Both the pre- and
        /// post-processing lists share this array.
        /// </summary>
        private static readonly int[] processingMinutes =
            new int[] { 0, 1, 5, 10, 15, 20, 30, 45, 60, 90, 120, 180, 240, 360, 480 };

        public IEnumerable<int> ReminderMinutesBeforeStart
        {
            get
            {
                return TimeIntervalValueProvider.reminderMinutes;
            }
        }

        /// <summary>
        /// Each enumeration converts the values afresh, so 90 yields 1 hour 30 minutes.
        /// </summary>
        public IEnumerable<TimeSpan> ReminderTimeSpansBeforeStart
        {
            get
            {
                foreach (var min in reminderMinutes)
                {
                    yield return TimeSpan.FromMinutes(min);
                }
            }
        }

        public IEnumerable<int> PreProcesingMinutes
        {
            get
            {
                return TimeIntervalValueProvider.processingMinutes;
            }
        }

        public IEnumerable<int> PostProcesingMinutes
        {
            get
            {
                return TimeIntervalValueProvider.processingMinutes;
            }
        }
    }
}
