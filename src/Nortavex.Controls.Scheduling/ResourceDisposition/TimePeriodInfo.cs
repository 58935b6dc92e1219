/*
 * Describes a time span by its start and duration, with End computed on each read. The absence
 * subtype adds an id and a subject.
 */
using System;

namespace Nortavex.Controls.ResourceDisposition
{
    public class TimePeriodInfo
    {
        public DateTime Start { get; set; }

        public TimeSpan Duration { get; set; }

        public DateTime End { get { return Start + Duration; } }
    }

    public class TimeAbsencePeriodInfo : TimePeriodInfo
    {
        public long Id { get; set; }

        public string Subject { get; set; }
    }
}
