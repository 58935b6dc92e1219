using System;

namespace Nortavex
{
    /// <summary>
    /// Half-open interval of points in time [Start, End). Equal when Start and End are equal.
    /// </summary>
    public struct DateTimeInterval : IEquatable<DateTimeInterval>
    {
        public static readonly DateTimeInterval Empty = new DateTimeInterval(new DateTime(), new DateTime());

        public readonly DateTime Start;
        public readonly DateTime End;

        public DateTimeInterval(DateTime start, DateTime end)
        {
            Start = start;
            End = end;
        }

        public DateTimeInterval(DateTime start, TimeSpan duration) : this(start, start + duration)
        {
        }

        public bool IsEmpty
        {
            get { return Start == End; }
        }

        public TimeSpan TotalDuration
        {
            get { return End - Start; }
        }

        /// <summary>
        /// An interval without an end: its End is DateTime.MaxValue (how open-ended periods are
        /// kept, e.g. a rental object's disposition).
        /// </summary>
        public bool IsOpen
        {
            get { return End == DateTime.MaxValue; }
        }

        /// <summary>
        /// The part both intervals cover; Empty when they do not overlap.
        /// </summary>
        public DateTimeInterval GetIntersection(DateTimeInterval other)
        {
            DateTime start = Start > other.Start ? Start : other.Start;
            DateTime end = End < other.End ? End : other.End;
            return start < end ? new DateTimeInterval(start, end) : Empty;
        }

        public bool Contains(DateTime d)
        {
            return Start <= d && End > d;
        }

        /// <summary>
        /// Whether <paramref name="other"/> lies wholly within this interval (both half-open, so
        /// equal ends count as inside).
        /// </summary>
        public bool Contains(DateTimeInterval other)
        {
            return Start <= other.Start && other.End <= End;
        }

        public bool IntersectionExists(DateTime l, DateTime r)
        {
            return r > Start && l < End;
        }

        public bool Equals(DateTimeInterval other)
        {
            return Start == other.Start && End == other.End;
        }

        public override bool Equals(object obj)
        {
            return obj is DateTimeInterval && Equals((DateTimeInterval)obj);
        }

        public override int GetHashCode()
        {
            return Start.GetHashCode() ^ (End.GetHashCode() * 397);
        }

        public static bool operator ==(DateTimeInterval a, DateTimeInterval b)
        {
            return a.Equals(b);
        }

        public static bool operator !=(DateTimeInterval a, DateTimeInterval b)
        {
            return !a.Equals(b);
        }

        public override string ToString()
        {
            return string.Format("[{0:yyyy-MM-dd HH:mm:ss}, {1:yyyy-MM-dd HH:mm:ss})", Start, End);
        }
    }
}
