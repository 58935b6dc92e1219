using System;

namespace Nortavex
{
    /// <summary>
    /// Half-open interval of times of day [Start, End), both offsets from midnight. Equal when
    /// Start and End are equal.
    /// </summary>
    public struct TimeInterval : IEquatable<TimeInterval>
    {
        public readonly TimeSpan Start;
        public readonly TimeSpan End;

        public TimeInterval(TimeSpan start, TimeSpan end)
        {
            Start = start;
            End = end;
        }

        public TimeSpan TotalDuration
        {
            get { return End - Start; }
        }

        public bool Contains(TimeSpan t)
        {
            return Start <= t && End > t;
        }

        /// <summary>
        /// The part of [l, r) that lies in this interval, as a duration; zero when they do not meet.
        /// </summary>
        public TimeSpan GetIntersection(TimeSpan l, TimeSpan r)
        {
            if (r > Start && l < End)
            {
                return (r > End ? End : r) - (l < Start ? Start : l);
            }
            return TimeSpan.Zero;
        }

        public bool Equals(TimeInterval other)
        {
            return Start == other.Start && End == other.End;
        }

        public override bool Equals(object obj)
        {
            return obj is TimeInterval && Equals((TimeInterval)obj);
        }

        public override int GetHashCode()
        {
            return Start.GetHashCode() ^ (End.GetHashCode() * 397);
        }

        public override string ToString()
        {
            return string.Format("[{0}, {1})", Start, End);
        }
    }
}
