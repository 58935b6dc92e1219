/*
 * Models a weekly work pattern with dated exceptions and answers how much work time lies in a
 * period. WorkDay holds one weekday's time-of-day intervals. WorkCalendar keeps one WorkDay per
 * weekday plus three lists kept in Start order: whole-day holidays, additional work times and work
 * time reductions. Every change raises a pending validation level. Validate checks holidays, then
 * additional times, then reductions, lowering the level after each stage, and the query methods
 * refuse to run while the stage they rely on is still pending. GetWorkTimes merges everything into
 * concrete intervals through IntervalUtility's step function.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Nortavex.Business.ResourceDisposition
{
    public class WorkDay
    {
        private readonly DayOfWeek m_Day;
        private readonly TimeInterval[] m_WorkTimes;
        public DayOfWeek Day
        {
            get { return m_Day; }
        }
        public IEnumerable<TimeInterval> WorkTimes
        {
            get { return m_WorkTimes; }
        }
        /// <summary>
        /// Reads times as start/end pairs, so {8h, 12h, 13h, 17h} gives two work times, 8:00–12:00
        /// and 13:00–17:00. An odd length makes times[i + 1] run past the end and throw
        /// IndexOutOfRangeException.
        /// </summary>
        public WorkDay(DayOfWeek day, TimeSpan[] times)
        {
            m_Day = day;
            m_WorkTimes = new TimeInterval[times.Length / 2];
            for (int i = 0; i < times.Length; i += 2)
            {
                m_WorkTimes[i / 2] = new TimeInterval(times[i], times[i + 1]);
            }
        }
        /// <summary>
        /// Keeps the caller's array itself, so later writes to that array show up in this day.
        /// </summary>
        public WorkDay(DayOfWeek day, TimeInterval[] worktimes)
        {
            m_Day = day;
            m_WorkTimes = worktimes;
        }
        public TimeSpan TotalDuration
        {
            get
            {
                TimeSpan x = TimeSpan.Zero;
                for (int i = 0; i < m_WorkTimes.Length; ++i)
                {
                    x += m_WorkTimes[i].TotalDuration;
                }
                return x;
            }
        }
        /// <summary>
        /// l and r are times of day. The result adds up what each work time's GetIntersection
        /// returns for them.
        /// </summary>
        public TimeSpan GetIntersection(TimeSpan l, TimeSpan r)
        {
            TimeSpan x = TimeSpan.Zero;
            for (int i = 0; i < m_WorkTimes.Length; ++i)
            {
                x += m_WorkTimes[i].GetIntersection(l, r);
            }
            return x;
        }
    }
    /// <summary>
    /// A half-open interval [Start, End). A start equal to end is allowed and means an empty
    /// interval. Name plays no part in equality, hashing or ordering, and CompareTo looks only at
    /// Start, which is what the sorted lists order by.
    /// </summary>
    public struct NamedDateTimeInterval : IComparable<NamedDateTimeInterval>
    {
        /// <summary>
        /// Both dates are the default DateTime. GetIntersectionInterval returns this value when
        /// there is no overlap.
        /// </summary>
        public static readonly NamedDateTimeInterval Empty = new NamedDateTimeInterval(new DateTime(), new DateTime());
        public readonly long Id;
        public readonly string Name;
        public readonly DateTime Start;
        public readonly DateTime End;
        public NamedDateTimeInterval(DateTime start, DateTime end) : this(0, null, start, end) { }
        public NamedDateTimeInterval(long id, DateTime start, DateTime end) : this(id, null, start, end) { }
        public NamedDateTimeInterval(long id, string name, DateTime start, DateTime end)
        {
            if (start > end)
            {
                throw new ArgumentException(string.Format("Invalid interval dates: [{0:yyyy-MM-dd HH:mm:ss}, {1:yyyy-MM-dd HH:mm:ss})", start, end));
            }
            Id = id;
            Name = name;
            Start = start;
            End = end;
        }
        public NamedDateTimeInterval(DateTimeInterval t) : this(0, t.Start, t.End) { }
        public TimeSpan TotalDuration
        {
            get { return End - Start; }
        }
        public bool Contains(DateTime d)
        {
            return Start <= d && End > d;
        }
        /// <summary>
        /// Intervals that only touch do not intersect: [8:00, 12:00) against [12:00, 13:00) is
        /// false because l &lt; End fails.
        /// </summary>
        public bool IntersectionExists(DateTime l, DateTime r)
        {
            return r > Start && l < End;
        }
        /// <summary>
        /// Clamps the query to this interval. [8:00, 12:00) against [10:00, 14:00) gives 12:00 −
        /// 10:00 = 2h, and no overlap gives zero.
        /// </summary>
        public TimeSpan GetIntersection(DateTime l, DateTime r)
        {
            if (r > Start && l < End)
            {
                return (r > End ? End : r) - (l < Start ? Start : l);
            }
            return new TimeSpan();
        }
        public NamedDateTimeInterval GetIntersectionInterval(DateTime l, DateTime r)
        {
            if (r > Start && l < End)
            {
                return new NamedDateTimeInterval(l < Start ? Start : l, r > End ? End : r);
            }
            return Empty;
        }
        public int CompareTo(NamedDateTimeInterval other)
        {
            return Start.CompareTo(other.Start);
        }
        /// <summary>
        /// Name is ignored, so two entries that differ only in name compare equal.
        /// </summary>
        public static bool operator ==(NamedDateTimeInterval a, NamedDateTimeInterval b)
        {
            return a.Id == b.Id && a.Start == b.Start && a.End == b.End;
        }
        public static bool operator !=(NamedDateTimeInterval a, NamedDateTimeInterval b)
        {
            return !(a == b);
        }
        public override bool Equals(object other)
        {
            if (other is NamedDateTimeInterval)
            {
                NamedDateTimeInterval t = (NamedDateTimeInterval)other;
                return this == t;
            }
            return false;
        }
        public override int GetHashCode()
        {
            return Id.GetHashCode() ^ Start.GetHashCode() ^ End.GetHashCode();
        }
        public override string ToString()
        {
            return string.Format("id={0}, name={1}, [{2:yyyy-MM-dd HH:mm:ss}, {3:yyyy-MM-dd HH:mm:ss})", Id, Name, Start, End);
        }
    }
    /// <summary>
    /// Keeps items in CompareTo order by a linear search on each Add. Because Add hides rather than
    /// overrides, calls made through a List&lt;T&gt; reference, or through Insert or AddRange, skip
    /// the ordering.
    /// </summary>
    public class SortedList<T> : List<T> where T : struct, IComparable<T>
    {
        public SortedList() { }
        public SortedList(SortedList<T> collection) : base(collection) { }
        public new void Add(T item)
        {
            int i = 0;
            // Stops at the first item not less than the new one, so a new item goes in front of
            // existing equal items.
            while (i < Count && this[i].CompareTo(item) < 0)
            {
                ++i;
            }
            if (i < Count)
            {
                Insert(i, item);
            }
            else
            {
                base.Add(item);
            }
        }
    }
    public class WorkCalendar
    {
        /// <summary>
        /// The three stage constants are levels for m_ValidationLevel. Level 3 means holidays and
        /// every later stage are unchecked, 2 means additional times and reductions are unchecked,
        /// 1 means only reductions are unchecked, and 0 means fully validated. Each hours getter
        /// requires the level to be below its own stage.
        /// </summary>
        private const byte HolidayValidation = 3;
        private const byte AdditionalWorkTimeValidation = 2;
        private const byte WorkTimeReductionValidation = 1;
        /// <summary>
        /// Upper bound on the number of days the day loop in GetWorkTimes may cover.
        /// </summary>
        private const int MaxWorkTimesGenerationDays = 1000;
        /// <summary>
        /// Indexed by (int)DayOfWeek, with Sunday at 0. A null slot marks a weekday without work.
        /// </summary>
        private WorkDay[] m_WorkDays;
        private SortedList<NamedDateTimeInterval> m_Holidays;
        private SortedList<NamedDateTimeInterval> m_AdditionalWorkTimes;
        private SortedList<NamedDateTimeInterval> m_WorkTimeReductions;
        /// <summary>
        /// Starts at 0, so a new calendar with no exceptions counts as validated.
        /// </summary>
        private byte m_ValidationLevel;
        public enum ValidationBehavior
        {
            Remove,
            ThrowException
        }
        public long Id { get; private set; }
        public IEnumerable<WorkDay> WorkDays
        {
            get { return m_WorkDays; }
        }
        public IEnumerable<NamedDateTimeInterval> Holidays
        {
            get { return m_Holidays; }
        }
        public IEnumerable<NamedDateTimeInterval> AdditionalWorkTimes
        {
            get { return m_AdditionalWorkTimes; }
        }
        public IEnumerable<NamedDateTimeInterval> WorkTimeReductions
        {
            get { return m_WorkTimeReductions; }
        }
        public decimal HoursPerDay { get; private set; }

        /// <summary>
        /// Days with zero total duration stay null, so null alone signals a non-working day. A
        /// later entry for the same weekday overwrites an earlier one.
        /// </summary>
        public WorkCalendar(long id, decimal hoursPerDay, IEnumerable<WorkDay> workDays)
        {
            Id = id;
            HoursPerDay = hoursPerDay;
            m_WorkDays = new WorkDay[7];

            foreach (WorkDay day in workDays)
            {
                if (day != null && day.TotalDuration != TimeSpan.Zero)
                {
                    m_WorkDays[(int)day.Day] = day;
                }
            }
            m_Holidays = new SortedList<NamedDateTimeInterval>();
            m_AdditionalWorkTimes = new SortedList<NamedDateTimeInterval>();
            m_WorkTimeReductions = new SortedList<NamedDateTimeInterval>();
        }

        /// <summary>
        /// Clone gives a new array that still points at the same WorkDay objects. The lists are new
        /// lists holding the same struct entries in the same order.
        /// </summary>
        public WorkCalendar(WorkCalendar other)
        {
            Id = other.Id;
            HoursPerDay = other.HoursPerDay;
            m_WorkDays = (WorkDay[])other.m_WorkDays.Clone();
            m_Holidays = new SortedList<NamedDateTimeInterval>(other.m_Holidays);
            m_AdditionalWorkTimes = new SortedList<NamedDateTimeInterval>(other.m_AdditionalWorkTimes);
            // m_ValidationLevel is copied, so the copy needs validation whenever the source still
            // needs it.
            m_WorkTimeReductions = new SortedList<NamedDateTimeInterval>(other.m_WorkTimeReductions);
            m_ValidationLevel = other.m_ValidationLevel;
        }

        /// <summary>
        /// Sets the level to 3, so every stage runs again on the next Validate.
        /// </summary>
        public void SetWorkDay(WorkDay workday)
        {
            if (workday.TotalDuration == TimeSpan.Zero)
            {
                m_WorkDays[(int)workday.Day] = null;
            }
            else
            {
                m_WorkDays[(int)workday.Day] = workday;
            }
            m_ValidationLevel = HolidayValidation;
        }
        /// <summary>
        /// The time part is dropped, so a holiday always covers a whole day, from midnight to the
        /// next midnight. Duplicate dates are accepted here and left for Validate to handle.
        /// </summary>
        public void AddHoliday(long id, DateTime date, string name = null)
        {
            date = date.Date;
            m_Holidays.Add(new NamedDateTimeInterval(id, name, date, date.AddDays(1)));
            m_ValidationLevel = HolidayValidation;
        }
        /// <summary>
        /// Matches Start exactly, and every holiday starts at midnight, so a date that carries a
        /// time of day removes nothing.
        /// </summary>
        public void RemoveHoliday(DateTime date)
        {
            m_Holidays.RemoveAll(x => x.Start == date);
            m_ValidationLevel = HolidayValidation;
        }
        public void RemoveHoliday(long id)
        {
            m_Holidays.RemoveAll(x => x.Id == id);
            m_ValidationLevel = HolidayValidation;
        }
        public void AddAdditionalWorkTime(NamedDateTimeInterval t)
        {
            AddAdditionalWorkTime(t.Id, t.Start, t.End, t.Name);
        }
        /// <summary>
        /// The interval must lie within one calendar day. One that ends at the next midnight is
        /// rejected, because its end.Date is the following day. Id 0 skips the duplicate-id check,
        /// so several entries with id 0 can coexist.
        /// </summary>
        public virtual void AddAdditionalWorkTime(long id, DateTime start, DateTime end, string name)
        {
            if (start.Date != end.Date)
            {
                throw new ArgumentException(string.Format("Additional work time should be limited by one day: [{0:yyyy-MM-dd HH:mm:ss}, {1:yyyy-MM-dd HH:mm:ss})", start, end));
            }
            if (id != 0 && m_AdditionalWorkTimes.Any(x => x.Id == id))
            {
                throw new ArgumentException(string.Format("Additional work time with id [{0}] already exists: [{1:yyyy-MM-dd HH:mm:ss}, {2:yyyy-MM-dd HH:mm:ss})", id, start, end));
            }
            m_AdditionalWorkTimes.Add(new NamedDateTimeInterval(id, name, start, end));
            // Math.Max stops a pending holiday stage (3) from being lowered to 2.
            m_ValidationLevel = Math.Max(m_ValidationLevel, AdditionalWorkTimeValidation);
        }
        public void RemoveAdditionalWorkTime(long id)
        {
            m_AdditionalWorkTimes.RemoveAll(x => x.Id == id);
            m_ValidationLevel = Math.Max(m_ValidationLevel, AdditionalWorkTimeValidation);
        }
        public void AddWorkTimeReduction(NamedDateTimeInterval t)
        {
            AddWorkTimeReduction(t.Id, t.Start, t.End, t.Name);
        }
        /// <summary>
        /// Follows the same one-day and duplicate-id rules as additional work time.
        /// </summary>
        public virtual void AddWorkTimeReduction(long id, DateTime start, DateTime end, string name)
        {
            if (start.Date != end.Date)
            {
                throw new ArgumentException(string.Format("Work time reduction should be limited by one day: [{0:yyyy-MM-dd HH:mm:ss}, {1:yyyy-MM-dd HH:mm:ss})", start, end));
            }
            if (id != 0 && m_WorkTimeReductions.Any(x => x.Id == id))
            {
                throw new ArgumentException(string.Format("Work time reduction with id [{0}] already exists: [{1:yyyy-MM-dd HH:mm:ss}, {2:yyyy-MM-dd HH:mm:ss})", id, start, end));
            }
            m_WorkTimeReductions.Add(new NamedDateTimeInterval(id, name, start, end));
            m_ValidationLevel = Math.Max(m_ValidationLevel, WorkTimeReductionValidation);
        }
        public void RemoveWorkTimeReduction(long id)
        {
            m_WorkTimeReductions.RemoveAll(x => x.Id == id);
            m_ValidationLevel = Math.Max(m_ValidationLevel, WorkTimeReductionValidation);
        }

        // Three different "levels" of validation are implemented. They are:
        // 1) all holidays - all holidays are not overlapping (there can not be two holidays on the same day)
        // 2) all additional work times - all additional work times are not overlapping and not intersecting with regular work times (additional work time should be added only on the non-working day)
        // 3) all work time reductions - all work time reductions are not overlapping and fall onto work time only

        public void Validate(ValidationBehavior behavior = ValidationBehavior.Remove)
        {
            if (m_ValidationLevel == 0)
            {
                return;
            }
            // The summary trace is only built when the switch is at Verbose.
            if (ts.Switch.Level == SourceLevels.Verbose)
            {
                if (m_Holidays.Count > 0 || m_AdditionalWorkTimes.Count > 0 || m_WorkTimeReductions.Count > 0)
                {
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Validating intervals for calendar [{0}]. Found [{1}] holidays, [{2}] additional work times, [{3}] work time reductions", Id, m_Holidays.Count, m_AdditionalWorkTimes.Count, m_WorkTimeReductions.Count);
                }
            }
            // Validation always restarts at the holiday stage, whichever stage was pending, and
            // lowers the level after each stage. This ordering lets the reduction stage call
            // GetHolidayHours and GetAdditionalWorkTimesHours, which refuse to run while their own
            // stage is pending. If ThrowException stops a stage, the level stays at that stage, so
            // its getters and those of later stages keep refusing.
            m_ValidationLevel = HolidayValidation;
            for (int i = 1; i < m_Holidays.Count; ++i)
            {
                // Holidays are sorted by Start, so entries on the same date sit next to each
                // other. In Remove mode the entry at i is removed and --i compares whatever moves
                // into i against the kept entry, so three holidays on one date lose two.
                if (m_Holidays[i].Start == m_Holidays[i - 1].Start)
                {
                    if (behavior == ValidationBehavior.Remove)
                    {
                        ts.TraceEvent(TraceEventType.Warning, 1, "Holiday {0} on {1:yyyy-MM-dd} falls onto another holiday. Removing....", m_Holidays[i].Name, m_Holidays[i].Start);
                        m_Holidays.RemoveAt(i);
                        --i;
                    }
                    else
                    {
                        // Unlike the other stages, this one passes no translation key.
                        AssertCalendarValidationFailed(null, "Holiday in calendar [{calendar}] should not fall onto another holiday: [{start:yyyy-MM-dd HH:mm}] - [{end:yyyy-MM-dd HH:mm}] ([{name}]).", m_Holidays[i]);
                    }
                }
            }
            --m_ValidationLevel;
            for (int i = 0; i < m_AdditionalWorkTimes.Count; ++i)
            {
                var t = m_AdditionalWorkTimes[i];
                // Each entry is compared only with the entry before it, which after removals is
                // the last one kept. [9:00, 11:00) following [8:00, 10:00) overlaps because 9:00 <
                // 10:00.
                if (i > 0 && t.Start < m_AdditionalWorkTimes[i - 1].End)
                {
                    if (behavior == ValidationBehavior.Remove)
                    {
                        ts.TraceEvent(TraceEventType.Warning, 1, "Additional work time {0} on {1:yyyy-MM-dd HH:mm:ss} - {2:yyyy-MM-dd HH:mm:ss} overlaps with another additional work time. Removing....", t.Id, t.Start, t.End);
                        m_AdditionalWorkTimes.RemoveAt(i);
                        --i;
                    }
                    else
                    {
                        AssertCalendarValidationFailed("AdditionalWorktimeIntersectionWithAdditionalWorktime", "Additional work time in calendar [{calendar}] should not have intersections with other additional work times: [{start:yyyy-MM-dd HH:mm}] - [{end:yyyy-MM-dd HH:mm}] ([{name}]).", t);
                    }
                }
                else if (GetWorkDayHours(t.Start, t.End) != TimeSpan.Zero && !m_Holidays.Any(x => x.Start == t.Start.Date))
                {
                    // This case is reached when the entry meets regular weekly work time and its
                    // date is not a holiday. For example, 10:00–12:00 on a Monday worked 9–17
                    // fails unless that Monday is a holiday.
                    if (behavior == ValidationBehavior.Remove)
                    {
                        ts.TraceEvent(TraceEventType.Warning, 1, "Additional work time {0} on {1:yyyy-MM-dd HH:mm:ss} - {2:yyyy-MM-dd HH:mm:ss} in calendar {3} has intersections with regular work times. Removing....", t.Id, t.Start, t.End, Id);
                        m_AdditionalWorkTimes.RemoveAt(i);
                        --i;
                    }
                    else
                    {
                        AssertCalendarValidationFailed("AdditionalWorktimeIntersectionWithRegularWorktime", "Additional work time in calendar [{calendar:Medium}] should not have intersections with regular work times: [{start:yyyy-MM-dd HH:mm}] - [{end:yyyy-MM-dd HH:mm}] ([{name}]).", t);
                    }
                }
            }
            --m_ValidationLevel;
            for (int i = 0; i < m_WorkTimeReductions.Count; ++i)
            {
                var t = m_WorkTimeReductions[i];
                // Uses the same neighbour overlap rule as the additional work time stage.
                if (i > 0 && t.Start < m_WorkTimeReductions[i -1].End)
                {
                    if (behavior == ValidationBehavior.Remove)
                    {
                        ts.TraceEvent(TraceEventType.Warning, 1, "Work time reduction {0} on {1:yyyy-MM-dd HH:mm:ss} - {2:yyyy-MM-dd HH:mm:ss} overlaps with another work time reduction. Removing....", t.Id, t.Start, t.End);
                        m_WorkTimeReductions.RemoveAt(i);
                        --i;
                    }
                    else
                    {
                        AssertCalendarValidationFailed("WorktimeReductionIntersectionsWithWorktimeReduction", "Work time reduction in calendar [{calendar}] should not have intersections with other work time reductions: [{start:yyyy-MM-dd HH:mm}] - [{end:yyyy-MM-dd HH:mm}] ([{name}]).", t);
                    }
                }
                else if (GetWorkDayHours(t.Start, t.End) - GetHolidayHours(t.Start, t.End) + GetAdditionalWorkTimesHours(t.Start, t.End) != t.TotalDuration)
                {
                    // This case is reached when the actual work time in the span, regular time
                    // minus holidays plus additional time, differs from the reduction's length.
                    // With work from 9:00 to 17:00, a reduction of 16:00–18:00 finds 1h of work
                    // against a 2h length and fails.
                    if (behavior == ValidationBehavior.Remove)
                    {
                        ts.TraceEvent(TraceEventType.Warning, 1, "Work time reduction {0} on {1:yyyy-MM-dd HH:mm:ss} - {2:yyyy-MM-dd HH:mm:ss} does not completely fall onto non work time. Removing....", t.Id, t.Start, t.End);
                        m_WorkTimeReductions.RemoveAt(i);
                        --i;
                    }
                    else
                    {
                        AssertCalendarValidationFailed("WorktimeReductionWorkingTimeCovering", "Work time reduction in calendar [{calendar}] doesn't fully cover work time: [{start:yyyy-MM-dd HH:mm}] - [{end:yyyy-MM-dd HH:mm}] ([{name}]).", t);
                    }
                }
            }
            // After this step the level is 0, and every getter as well as GetWorkTimes accepts
            // calls.
            --m_ValidationLevel;
        }
        /// <summary>
        /// Fills the message parameters calendar, start, end and name, then always throws. The
        /// loops in Validate depend on this because they do not leave the loop themselves in
        /// ThrowException mode.
        /// </summary>
        private void AssertCalendarValidationFailed(string errorMessageTranslationKey, string fallbackErrorMessage, NamedDateTimeInterval t)
        {
            LocalizableException exception = new LocalizableException(errorMessageTranslationKey, fallbackErrorMessage);
            exception.LocalizableMessage.SetId("calendar", Id);
            exception.LocalizableMessage.SetDateTime("start", t.Start);
            exception.LocalizableMessage.SetDateTime("end", t.End);
            exception.LocalizableMessage.SetString("name", t.Name);
            throw exception;
        }
        public WorkDay GetWorkDay(DateTime date)
        {
            return GetWorkDay(date.DayOfWeek);
        }
        public WorkDay GetWorkDay(DayOfWeek dayOfWeek)
        {
            return m_WorkDays[(int)dayOfWeek];
        }
        /// <summary>
        /// Scans every holiday and is true when the date falls within any holiday's day. It does
        /// not check the validation level.
        /// </summary>
        public bool IsHoliday(DateTime date)
        {
            return m_Holidays.Any(x => x.Contains(date));
        }
        public TimeSpan WorkWeekDuration
        {
            get
            {
                TimeSpan x = TimeSpan.Zero;
                foreach (WorkDay day in WorkDays)
                {
                    if (day != null)
                    {
                        x += day.TotalDuration;
                    }
                }
                return x;
            }
        }

        /// <summary>
        /// Uses only the weekly pattern and ignores holidays and the other exceptions. It maps both
        /// ends to a weekday and time-of-day position in a Sunday-first week, adds up work between
        /// the two positions, then adds whole weeks. When start's position lies after end's, the
        /// span wraps past Saturday, so the stretch from end's position to start's is summed and
        /// subtracted from a full week. With Monday to Friday worked 9–17 (a 40h week), Friday
        /// 12:00 to Monday 12:00 sums Monday 12:00 to Friday 12:00 as 5 + 24 + 3 = 32h, and 40 − 32
        /// = 8h.
        /// </summary>
        public TimeSpan GetWorkDayHours(DateTime start, DateTime end)
        {
            TimeSpan value = TimeSpan.Zero;
            if (start == end)
            {
                return value;
            }
            // The same weekday and time of day on different dates means an exact number of weeks,
            // so only the whole-week part below applies.
            if (start.DayOfWeek != end.DayOfWeek || start.TimeOfDay != end.TimeOfDay)
            {
                DayOfWeek d0, d1;
                TimeSpan t0, t1;
                bool shouldSubstractFromTotal = false;
                if (start.DayOfWeek < end.DayOfWeek || (start.DayOfWeek == end.DayOfWeek && start.TimeOfDay < end.TimeOfDay))
                {
                    d0 = start.DayOfWeek;
                    t0 = start.TimeOfDay;
                    d1 = end.DayOfWeek;
                    t1 = end.TimeOfDay;
                }
                else
                {
                    d0 = end.DayOfWeek;
                    t0 = end.TimeOfDay;
                    d1 = start.DayOfWeek;
                    t1 = start.TimeOfDay;
                    shouldSubstractFromTotal = true;
                }
                foreach (WorkDay day in WorkDays)
                {
                    if (day != null && day.Day >= d0 && day.Day <= d1)
                    {
                        // Days in between are measured from 0 to 24h. The first and last days are
                        // clipped to t0 and t1, and a span within one day gets both clips.
                        value += day.GetIntersection(d0 == day.Day ? t0 : TimeSpan.Zero,
                            d1 == day.Day ? t1 : TimeSpan.FromHours(24));
                    }
                }
                if (shouldSubstractFromTotal)
                {
                    value = WorkWeekDuration - value;
                }
            }
            // Each whole week, counted as floor(days / 7), adds a full week of work. A span of 10
            // days adds one week on top of the partial part computed above.
            double span = (end - start).TotalDays;
            if (span >= 7)
            {
                value += TimeSpan.FromTicks((int)Math.Floor(span / 7) * WorkWeekDuration.Ticks);
            }
            return value;
        }
        /// <summary>
        /// Holidays are sorted by Start, so the loop stops at the first holiday dated after end.
        /// Holidays on days without work add nothing. Holidays strictly inside the span add the
        /// whole day, while those on the start or end date add only the work times clipped to the
        /// part of the day inside the span.
        /// </summary>
        public TimeSpan GetHolidayHours(DateTime start, DateTime end)
        {
            if (m_ValidationLevel >= HolidayValidation)
            {
                throw new InvalidOperationException(string.Format("Method requires validation level below {0}", HolidayValidation));
            }
            TimeSpan value = new TimeSpan();
            foreach (NamedDateTimeInterval t in Holidays)
            {
                if (t.Start >= start.Date)
                {
                    if (!(t.Start <= end))
                    {
                        break;
                    }
                    WorkDay day = GetWorkDay(t.Start);
                    if (day != null)
                    {
                        if (t.Start != start.Date && t.Start != end.Date)
                        {
                            value += day.TotalDuration;
                        }
                        else
                        {
                            value += day.GetIntersection(t.Start == start.Date ? start.TimeOfDay : TimeSpan.Zero,
                                t.Start == end.Date ? end.TimeOfDay : TimeSpan.FromHours(24));
                        }
                    }
                }
            }
            return value;
        }
        public TimeSpan GetAdditionalWorkTimesHours(DateTime start, DateTime end)
        {
            if (m_ValidationLevel >= AdditionalWorkTimeValidation)
            {
                throw new InvalidOperationException(string.Format("Method requires validation level below {0}", AdditionalWorkTimeValidation));
            }
            TimeSpan value = TimeSpan.Zero;
            // Sorted by Start, so the scan stops at the first entry starting at or after end.
            // Earlier entries that miss the range add zero through GetIntersection.
            foreach (NamedDateTimeInterval t in AdditionalWorkTimes)
            {
                if (!(t.Start < end))
                {
                    break;
                }
                value += t.GetIntersection(start, end);
            }
            return value;
        }
        public TimeSpan GetWorkTimeReductionsHours(DateTime start, DateTime end)
        {
            if (m_ValidationLevel >= WorkTimeReductionValidation)
            {
                throw new InvalidOperationException(string.Format("Method requires validation level below {0}", WorkTimeReductionValidation));
            }
            TimeSpan value = TimeSpan.Zero;
            foreach (NamedDateTimeInterval t in WorkTimeReductions)
            {
                if (!(t.Start < end))
                {
                    break;
                }
                value += t.GetIntersection(start, end);
            }
            return value;
        }
        public TimeSpan GetTotalWorkTime(DateTime start, DateTime end)
        {
            // Gives net work time as regular time minus holidays plus additional time minus
            // reductions. The reductions getter requires level 0, so this needs a fully validated
            // calendar.
            return TimeSpan.Zero + GetWorkDayHours(start, end) - GetHolidayHours(start, end) + GetAdditionalWorkTimesHours(start, end) - GetWorkTimeReductionsHours(start, end);
        }
        /// <summary>
        /// Requires a fully validated calendar, midnight-aligned bounds and at most 1000 days. It
        /// builds a step function in which each regular work time on a non-holiday day adds 1, each
        /// additional time adds 1 and each reduction subtracts 1, then reads off the stretches at
        /// level 1.
        /// </summary>
        public List<DateTimeInterval> GetWorkTimes(DateTime start, DateTime end)
        {
            if (m_ValidationLevel != 0)
            {
                throw new InvalidOperationException("Method requires validation level 0");
            }
            if (start.TimeOfDay != TimeSpan.Zero || end.TimeOfDay != TimeSpan.Zero)
            {
                throw new ArgumentException(String.Format("Work times require interval without time of day part. Wrong interval: [{0:yyyy-MM-dd HH:mm}, {1:yyyy-MM-dd HH:mm})", start, end));
            }
            TimeSpan diff = end - start;
            if(diff.TotalDays > MaxWorkTimesGenerationDays)
            {
                throw new ArgumentException(String.Format("Work times can be generated for no more than {0} days. Wrong interval: [{1:yyyy-MM-dd HH:mm}, {2:yyyy-MM-dd HH:mm})", MaxWorkTimesGenerationDays, start, end));
            }
            var t = new IntervalUtility.StepFunctionInt32();
            DateTime it = start;
            // d follows the weekday of it step by step, wrapping from Saturday (6) back to Sunday
            // (0).
            int d = (int)it.DayOfWeek;
            while (it < end)
            {
                if (m_WorkDays[d] != null && !IsHoliday(it))
                {
                    foreach (var wt in m_WorkDays[d].WorkTimes)
                    {
                        if (wt.Start != wt.End)
                        {
                            t.Add(it.Add(wt.Start), it.Add(wt.End), 1);
                        }
                    }
                }
                it = it.AddDays(1);
                d = d == 6 ? 0 : d + 1;
            }
            // Entries that only partly intersect the range are added whole, not clipped, so a
            // result interval may reach outside [start, end). Only regular times check IsHoliday,
            // so additional work on a holiday is still counted.
            foreach (var at in AdditionalWorkTimes)
            {
                if (at.IntersectionExists(start, end))
                {
                    t.Add(at.Start, at.End, 1);
                }
            }
            foreach (var wr in WorkTimeReductions)
            {
                if (wr.IntersectionExists(start, end))
                {
                    t.Add(wr.Start, wr.End, -1);
                }
            }
            t.Sort();
            var r = new List<DateTimeInterval>();
            // Walks the sorted entries two at a time. The first MoveNext exposes the level between
            // Date and NextDate, and the second consumes the entry that closes that stretch. Every
            // Add puts in exactly two entries, so the count is even and NextDate and the second
            // MoveNext stay in range. For example, regular [8:00, 12:00) with a reduction [10:00,
            // 11:00) sorts to 8:+1, 10:−1, 11:+1, 12:−1 and yields [8:00, 10:00) and [11:00,
            // 12:00).
            while (t.HasNext)
            {
                t.MoveNext();
                // Equal dates mean a zero-length stretch, which is skipped whatever its level. A
                // non-empty stretch at any level other than 1 throws.
                if (t.Date != t.NextDate)
                {
                    if (t.Value == 1)
                    {
                        r.Add(new DateTimeInterval(t.Date, t.NextDate));
                    }
                    else
                    {
                        throw new InvalidOperationException(string.Format("Unexpected value of step function: {0}", t.Value));
                    }
                }
                t.MoveNext();
            }
            return r;
        }
        /// <summary>
        /// Shared by all calendars. It carries the removal warnings and the verbose summary written
        /// by Validate.
        /// </summary>
        private static TraceSource ts = new TraceSource("Business.Projects.ResourceDisposition");
    }
}
