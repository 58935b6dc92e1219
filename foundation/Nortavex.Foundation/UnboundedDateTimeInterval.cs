using System;

namespace Nortavex
{
    /// <summary>
    /// Interval of points in time [Start, End) whose bounds may be open: a null Start reaches
    /// back without limit, a null End onward without limit.
    /// </summary>
    public struct UnboundedDateTimeInterval
    {
        public readonly DateTime? Start;
        public readonly DateTime? End;

        public UnboundedDateTimeInterval(DateTime? start, DateTime? end)
        {
            Start = start;
            End = end;
        }
    }
}
