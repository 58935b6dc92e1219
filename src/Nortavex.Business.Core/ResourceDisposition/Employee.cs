/*
 * Models one employee's work-calendar timeline as a list of EmployeeCalendar periods. Assigning a
 * calendar splits the timeline at a date, and removing one lets the preceding period take over its
 * range. Additional work times and work-time reductions are held on the employee and copied into
 * the periods they fall in, and each timeline change pushes them again into the periods whose
 * range moved. Non-work times are stored separately and are not given to periods. Holiday,
 * work-time and total queries walk the periods in start order, clip each one to the requested
 * range and ask the period for its share.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.ResourceDisposition
{
    public class Employee : IEmployeeCalendarInfo
    {
		public long Id { get; private set; }
        /// <summary>
        /// AssignWorkCalendar and RemoveWorkCalendarAt keep the periods sorted by Start, with each
        /// End touching the next Start; the range queries below depend on that order to stop early.
        /// </summary>
        public IEnumerable<EmployeeCalendar> Calendars { get { return m_Calandars; } }
        public IEnumerable<NamedDateTimeInterval> NonWorkTimes { get { return m_NonWorkTimes; } }

        public Employee(long id)
        {
			Id = id;
            m_Calandars = new List<EmployeeCalendar>();
            m_NonWorkTimes = new SortedList<NamedDateTimeInterval>();
            m_AdditionalWorkTimes = new List<NamedDateTimeInterval>();
            m_WorkTimeReductions = new List<NamedDateTimeInterval>();
        }

        /// <summary>
        /// Every employee-level interval is removed by id before any are added back, so the period
        /// gets no duplicates. Only intervals whose Start falls inside the period per IsEffectiveOn
        /// are added back, so intervals that a range change pushed outside are dropped.
        /// </summary>
        private void RefreshCalendarIndependentIntervals(EmployeeCalendar calendar)
        {
            m_AdditionalWorkTimes.ForEach(x => calendar.RemoveAdditionalWorkTime(x.Id));
            m_AdditionalWorkTimes.ForEach(x => { if (calendar.IsEffectiveOn(x.Start)) calendar.AddAdditionalWorkTime(x); });
            m_WorkTimeReductions.ForEach(x => calendar.RemoveWorkTimeReduction(x.Id));
            m_WorkTimeReductions.ForEach(x => { if (calendar.IsEffectiveOn(x.Start)) calendar.AddWorkTimeReduction(x); });
        }

        /// <summary>
        /// Example: with periods starting Jan 1 and Mar 1, assigning Feb 1 stops at index 1. The
        /// new period runs Feb 1 to Mar 1, and the Jan 1 period is cut to end Feb 1. With no later
        /// period, the new one ends at DateTime.MaxValue.
        /// </summary>
        public void AssignWorkCalendar(long assignmentId, WorkCalendar calendar, System.DateTime start)
        {
            int index = 0;
            // Because the list is sorted, a period with an equal start, if any, is met before the
            // loop reaches the first later one.
            while (index < m_Calandars.Count && m_Calandars[index].Start <= start)
            {
                if (m_Calandars[index].Start == start)
                {
                    throw new AmbiguousCalendarAssignmentException(m_Calandars[index].Id, Id, start);
                }
                index++;
            }

            System.DateTime end = System.DateTime.MaxValue;

            if (index < m_Calandars.Count)
            {
                end = m_Calandars[index].Start;
                m_Calandars.Insert(index, new EmployeeCalendar(assignmentId, calendar, start, end));
            }
            else
            {
                m_Calandars.Add(new EmployeeCalendar(assignmentId, calendar, start, end));
            }

            if (index > 0)
            {
                // Uses the inserted period's Start, which the EmployeeCalendar constructor has
                // truncated to a date, rather than the raw start.
                m_Calandars[index - 1].ChangeEnd(m_Calandars[index].Start);
                RefreshCalendarIndependentIntervals(m_Calandars[index - 1]);
            }

            // The following period's range is unchanged, so only the new period and its
            // predecessor are refreshed.
            RefreshCalendarIndependentIntervals(m_Calandars[index]);
        }

        /// <summary>
        /// Only the first period with this assignment id is removed; returns false when none
        /// matches.
        /// </summary>
        public bool RemoveWorkCalendar(long assignmentId)
        {
            for (int index = 0; index < m_Calandars.Count; index++)
            {
                if (m_Calandars[index].AssignmentId == assignmentId)
                {
                    RemoveWorkCalendarAt(index);
                    return true;
                }
            }
            return false;
        }

        public bool RemoveWorkCalendar(long calendarId, System.DateTime start)
        {
            for (int index = 0; index < m_Calandars.Count; index++)
            {
                if (m_Calandars[index].Id == calendarId && m_Calandars[index].Start == start)
                {
                    RemoveWorkCalendarAt(index);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The predecessor is stretched to the removed period's End so no gap opens, then refreshed
        /// to take in intervals that start in the range it gained. Removing the first period has no
        /// predecessor to stretch.
        /// </summary>
        private void RemoveWorkCalendarAt(int index)
        {
            if (index > 0)
            {
                m_Calandars[index - 1].ChangeEnd(m_Calandars[index].End);
                RefreshCalendarIndependentIntervals(m_Calandars[index - 1]);
            }

            m_Calandars.RemoveAt(index);            
        }

        public void AddNonWorkTime(NamedDateTimeInterval nonworktime)
        {
            m_NonWorkTimes.Add(nonworktime);
        }

        public void AddNonWorkTime(long id, System.DateTime start, System.DateTime end, string name = null)
        {
            m_NonWorkTimes.Add(new NamedDateTimeInterval(id, name, start, end));
        }

        public bool RemoveNonWorkTime(long id)
        {
            return m_NonWorkTimes.RemoveAll(x => x.Id == id) > 0;
        }

        public void AddAdditionalWorkTime(long id, System.DateTime start, System.DateTime end, string name = null)
        {
            AddAdditionalWorkTime(new NamedDateTimeInterval(id, name, start, end));
        }

        /// <summary>
        /// Stored on the employee so later reassignments can redistribute it, and given now to
        /// every period it intersects, so an interval spanning two periods lands in both.
        /// </summary>
        public void AddAdditionalWorkTime(NamedDateTimeInterval t)
        {
            m_AdditionalWorkTimes.Add(t);

            foreach (EmployeeCalendar c in Calendars)
            {
                if (t.IntersectionExists(c.Start, c.End))
                {
                    c.AddAdditionalWorkTime(t);
                }
            }
        }

        /// <summary>
        /// The removal by id is sent to every period, whether or not that period held the interval.
        /// </summary>
        public void RemoveAdditionalWorkTime(long id)
        {
            m_AdditionalWorkTimes.RemoveAll(x => x.Id == id);

            foreach (EmployeeCalendar c in Calendars)
            {
                c.RemoveAdditionalWorkTime(id);
            }
        }

        public void AddWorkTimeReduction(long id, System.DateTime start, System.DateTime end, string name = null)
        {
            AddWorkTimeReduction(new NamedDateTimeInterval(id, name, start, end));
        }

        public void AddWorkTimeReduction(NamedDateTimeInterval t)
        {
            m_WorkTimeReductions.Add(t);

            foreach (EmployeeCalendar c in Calendars)
            {
                if (t.IntersectionExists(c.Start, c.End))
                {
                    c.AddWorkTimeReduction(t);
                }
            }
        }

        public void RemoveWorkTimeReduction(long id)
        {
            m_WorkTimeReductions.RemoveAll(x => x.Id == id);

            foreach (EmployeeCalendar c in Calendars)
            {
                c.RemoveWorkTimeReduction(id);
            }
        }

        /// <summary>
        /// Under ThrowException, each employee-level interval must also start inside some period;
        /// under other behaviors this orphan check is skipped.
        /// </summary>
        public void ValidateCalendars(WorkCalendar.ValidationBehavior behavior = WorkCalendar.ValidationBehavior.Remove)
        {
            foreach (EmployeeCalendar calendar in Calendars)
            {
                calendar.Validate(behavior);
            }

            if (behavior == WorkCalendar.ValidationBehavior.ThrowException)
            {
                foreach (NamedDateTimeInterval t in m_AdditionalWorkTimes)
                {
                    AssertOrphanInterval(t);
                }

                foreach (NamedDateTimeInterval t in m_WorkTimeReductions)
                {
                    AssertOrphanInterval(t);
                }
            }
        }

        /// <summary>
        /// Only the interval's Start is checked, so an interval that begins inside a period and
        /// runs past its End passes.
        /// </summary>
        private void AssertOrphanInterval(NamedDateTimeInterval t)
        {
            bool res = m_Calandars.Any(x => x.IsEffectiveOn(t.Start));

            if (!res)
            {
                WorkCalendarException exception = new WorkCalendarException("WorkCalendarExceptionWithoutCalendarAssignment", "Employee [{employee:Short}] has additional work times or worktime reductions [{start:yyyy-MM-dd}] - [{end:yyyy-MM-dd}] without a work calendar being assigned during this time");
                exception.LocalizableMessage.SetId("employee", this.Id);
                exception.LocalizableMessage.SetDateTime("start", t.Start);
                exception.LocalizableMessage.SetDateTime("end", t.End);
                throw exception;
            }
        }

        private List<EmployeeCalendar> m_Calandars;
        private SortedList<NamedDateTimeInterval> m_NonWorkTimes;
        private List<NamedDateTimeInterval> m_AdditionalWorkTimes;
        private List<NamedDateTimeInterval> m_WorkTimeReductions;

        /// <summary>
        /// The loop breaks at the first period starting at or after end, relying on the Start
        /// ordering.
        /// </summary>
        public IList<NamedDateTimeInterval> GetHolidays(System.DateTime start, System.DateTime end)
        {
            List<NamedDateTimeInterval> res = new List<NamedDateTimeInterval>();

            foreach (EmployeeCalendar d in Calendars)
            {
                if (d.Start >= end)
                {
                    break;
                }

                // Clipping example: a period from Jan 10 to Feb 1 with a request from Jan 1 to Jan
                // 20 gives Jan 10 to Jan 20.
                System.DateTime periodStart = d.Start <= start ? start : d.Start;
                System.DateTime periodEnd = d.End > end ? end : d.End;

                foreach (NamedDateTimeInterval t in d.Holidays)
                {
                    if (t.IntersectionExists(periodStart, periodEnd))
                    {
                        res.Add(t);
                    }
                }
            }

            return res;
        }

        public IList<DateTimeInterval> GetWorkTimes(System.DateTime start, System.DateTime end)
        {
            List<DateTimeInterval> res = new List<DateTimeInterval>();
            foreach (EmployeeCalendar d in Calendars)
            {
                if (d.Start >= end)
                {
                    break;
                }

                System.DateTime periodStart = d.Start <= start ? start : d.Start;
                System.DateTime periodEnd = d.End > end ? end : d.End;
                res.AddRange(d.GetWorkTimes(periodStart, periodEnd));
            }

            return res;
        }

        /// <summary>
        /// Example: periods [Jan 1, Feb 1) and [Feb 1, MaxValue) with a request from Jan 15 to Feb
        /// 10 add Jan 15 to Feb 1 from the first period and Feb 1 to Feb 10 from the second.
        /// </summary>
        public System.TimeSpan GetTotalWorkTime(System.DateTime start, System.DateTime end)
        {
            if(start > end)
            {
                throw new System.ArgumentException("Start time should be before end time for the work time calculation");
            }

            if (start == end || this.Calendars == null)
            {
                return System.TimeSpan.Zero;
            }

            System.TimeSpan work = System.TimeSpan.Zero;

            System.DateTime periodStart = System.DateTime.MinValue;

            foreach (EmployeeCalendar d in Calendars)
            {
                if (d.Start >= end)
                {
                    break;
                }

                periodStart = d.Start <= start ? start : d.Start;

                // Skips periods that end at or before the request start, whose clipped range would
                // be empty or reversed.
                if (periodStart >= d.End)
                {
                    continue;
                }

                System.DateTime periodEnd = d.End > end ? end : d.End;

                work += d.GetTotalWorkTime(periodStart, periodEnd);
                periodStart = d.End;
            }

            return work;
        }

        /// <summary>
        /// Picks the period covering reportedDay, with Start inclusive and End exclusive. Returns 0
        /// when no period covers it, and SingleOrDefault throws if more than one does.
        /// </summary>
        public decimal GetHoursPerDay(System.DateTime reportedDay)
        {
            return Calendars.SingleOrDefault(c => c.Start <= reportedDay && reportedDay < c.End)?.HoursPerDay ?? 0;
        }
    }	
}
