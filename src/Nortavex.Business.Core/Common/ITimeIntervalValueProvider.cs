/*
 * Exposes selectable interval lists: reminder lead times as minutes and as TimeSpans, and
 * pre-processing and post-processing minutes.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Common
{
    public interface ITimeIntervalValueProvider
    {
        IEnumerable<int> ReminderMinutesBeforeStart { get; }
        IEnumerable<TimeSpan> ReminderTimeSpansBeforeStart { get; }
        IEnumerable<int> PreProcesingMinutes { get; }
        IEnumerable<int> PostProcesingMinutes { get; }
    }
}
