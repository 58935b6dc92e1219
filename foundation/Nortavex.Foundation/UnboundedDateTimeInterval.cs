using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex
{
    /// <summary>
    /// Which bounds of an interval count as inside it.
    /// </summary>
    [Flags]
    public enum IncludeEndPoints
    {
        None = 0,
        Start = 1,
        End = 2,
        Both = Start | End
    }

    /// <summary>
    /// Interval of points in time between two bounds that may be open: a null Start reaches back
    /// without limit, a null End onward without limit. Whether a bound itself belongs to the
    /// interval is the reader's choice (033's relative date filters build [Start, End), 012's grid
    /// filter and the contract versions, whole days, include both ends); the algebra below works on
    /// the bounds and leaves equal bounds to the caller.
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

        /// <summary>
        /// No point lies between the bounds: Start is after End (equal bounds keep that point).
        /// </summary>
        public bool IsEmpty
        {
            get { return Start.HasValue && End.HasValue && Start.Value > End.Value; }
        }

        public bool Contains(DateTime date, IncludeEndPoints include)
        {
            bool afterStart = !Start.HasValue || Start.Value < date
                || ((include & IncludeEndPoints.Start) != 0 && Start.Value == date);
            bool beforeEnd = !End.HasValue || date < End.Value
                || ((include & IncludeEndPoints.End) != 0 && End.Value == date);
            return afterStart && beforeEnd;
        }

        /// <summary>
        /// The later start and the earlier end; IsEmpty when the intervals do not meet.
        /// </summary>
        public UnboundedDateTimeInterval GetIntersection(DateTimeInterval other)
        {
            DateTime start = Start.HasValue && Start.Value > other.Start ? Start.Value : other.Start;
            DateTime end = End.HasValue && End.Value < other.End ? End.Value : other.End;
            return new UnboundedDateTimeInterval(start, end);
        }

        /// <summary>
        /// The stretches between consecutive bounds of both intervals that lie in exactly one of
        /// them, in order; a bound shared by two stretches is not merged away (whether that point
        /// belongs to one interval or both is the caller's to decide).
        /// </summary>
        public IEnumerable<UnboundedDateTimeInterval> GetSymmetricDifference(UnboundedDateTimeInterval other)
        {
            var points = new[] { Start, End, other.Start, other.End }
                .Where(p => p.HasValue).Select(p => p.Value).Distinct().OrderBy(p => p).ToList();
            var result = new List<UnboundedDateTimeInterval>();
            for (int i = 0; i <= points.Count; i++)
            {
                DateTime? lo = i > 0 ? points[i - 1] : (DateTime?)null;
                DateTime? hi = i < points.Count ? points[i] : (DateTime?)null;
                if (CoversStretch(lo, hi) != other.CoversStretch(lo, hi))
                {
                    result.Add(new UnboundedDateTimeInterval(lo, hi));
                }
            }
            return result;
        }

        // The inside of a stretch between two consecutive bounds is wholly in or wholly out.
        private bool CoversStretch(DateTime? lo, DateTime? hi)
        {
            return (!Start.HasValue || (lo.HasValue && Start.Value <= lo.Value))
                && (!End.HasValue || (hi.HasValue && End.Value >= hi.Value));
        }
    }
}
