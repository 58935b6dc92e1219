/*
 * Finds when a set of employees are all free, and which of their appointments or absences clash
 * with a given interval. LoadEmployeeCalendarIntervals reads non-deleted, non-all-day appointments
 * and absences for the employees from terpActivities. GetAvailableTimeIntervals merges those rows
 * with each employee's work times and holidays from the work-time disposition calendars into one
 * sorted timeline of +1/-1 events. GetNextEarliestAvailableTime and GetAvailableTimes both search
 * a one-month window and turn the resulting free gaps into proposed slots. Every query leaves out
 * the appointment being edited, identified by its master id, so it never conflicts with itself.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.ResourceDisposition;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using static Nortavex.Business.Constants;
using OblaTec.BW2Browser.Database;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using Microsoft.VisualBasic;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Activity.Appointments
{
public class AppointmentAttendeeAvailabilityService
{
    private static readonly TraceSource trace = new TraceSource("Connectivity.Calendar");

    private readonly Portal portal;

    public AppointmentAttendeeAvailabilityService(Portal portal)
    {
        this.portal = portal;
    }

    /// <summary>
    /// The master id comes from the first attendee, so an empty attendee sequence makes First()
    /// throw. Only attendees linked to employees are checked.
    /// </summary>
    public IReadOnlyList<EmployeeCalendarInterval> GetEmployeeConflictingAppointments(
        DateTimeInterval interval, IEnumerable<AppointmentAttendee> attendees)
    {
        return GetEmployeeConflictingAppointments(interval, ToEmployeeIds(attendees),
            attendees.First().MasterUniqueId.Id);
    }

    public IReadOnlyList<EmployeeCalendarInterval> GetEmployeeConflictingAppointments(
        DateTimeInterval interval, IEnumerable<long> employeeIds, long masterAppointmentId)
    {
        // Drops both the master appointment's own row and any participant copy that points to it
        // as master.
        return LoadEmployeeCalendarIntervals(interval.Start, interval.End, employeeIds)
            .Where(x => x.MasterUniqueId.Id != masterAppointmentId && x.UniqueId.Id != masterAppointmentId)
            .ToList();
    }

    private IReadOnlyList<EmployeeCalendarInterval> LoadEmployeeCalendarIntervals(DateTime start, DateTime end,
        IEnumerable<long> employeeIds)
    {
        // An empty employee list returns an empty result without querying the database.
        if (start == DateTime.MinValue || end == DateTime.MinValue || start > end)
            throw new ArgumentException("Invalid start / end dates");
        if (!employeeIds.Any()) return Array.Empty<EmployeeCalendarInterval>();
        // The SQL lower bound is widened to midnight of the start day, and the Where below then
        // narrows the rows to real overlap. Both overlap tests are strict: with an interval of
        // 10:00–11:00, a row from 9:00 to 10:00 is excluded because its End is not greater than
        // start. The employee ids are joined into the IN list.
        var sql = $@"SELECT Activity_ID, Activity_BOID, Activity_Master_Activity_ID, Activity_DateStart, Activity_DateEnd, Activity_IsAllDay, Activity_AssignedTo_Personnel_ID, Activity_CreatedAsParticipant
FROM terpActivities
WHERE Activity_BOID IN ({Constants.Activities.Objects.Appointment.Id}, {Organization.Objects.Absence.Id})
AND Activity_DateStart < {GetTimeStamp(end, DateFormat.GeneralDate)} AND Activity_DateEnd >= {GetTimeStamp(start.Date, DateFormat.GeneralDate)}
AND Activity_RecycleBin = 0
AND Activity_IsAllDay = 0
AND Activity_AssignedTo_Personnel_ID IN ({string.Join(",", employeeIds)})";
        return portal.GetTableNoCacheUpdate(sql)
            .GetTableRows()
            .Select(r => new EmployeeCalendarInterval(
                new ItemUniqueId(r.AsInt64("Activity_ID"), r.AsInt64("Activity_BOID")),
                new ItemUniqueId(r.AsBoolean("Activity_CreatedAsParticipant")
                    ? r.AsInt64("Activity_Master_Activity_ID")
                    : r.AsInt64("Activity_ID"), Constants.Activities.Objects.Appointment.Id),
                new ItemUniqueId(r.AsInt64("Activity_AssignedTo_Personnel_ID"), Organization.Objects.Employee.Id),
                r.AsDateTime("Activity_DateStart"), r.AsDateTime("Activity_DateEnd"), r.AsBoolean("Activity_IsAllDay")))
            .ToList()
            .Where(x => x.Interval.End > start && x.Interval.Start < end)
            .ToList();
    }

    /// <summary>
    /// Returns the first free slot of the requested length within a month from midnight of the
    /// start day, or null if there is none. With no employees, the requested interval is returned
    /// unchanged. For a request of 10:00–11:00, a free window of 8:00–10:30 has only 30 minutes
    /// after 10:00 and is skipped. A later window of 13:00–17:00 then yields 13:00–14:00.
    /// </summary>
    public DateTimeInterval? GetNextEarliestAvailableTime(DateTime start, DateTime end,
        IEnumerable<long> employeeIds, long masterAppointmentId)
    {
        if (!employeeIds.Any()) return new DateTimeInterval(start, end);
        var searchInterval = new DateTimeInterval(start.Date, start.Date.AddMonths(1));
        var requiredDuration = end - start;
        foreach (var availableInterval in GetAvailableTimeIntervals(searchInterval, requiredDuration, employeeIds,
            masterAppointmentId))
        {
            if (availableInterval.Start < start)
            {
                if (availableInterval.End - start < requiredDuration) continue;
                return new DateTimeInterval(start, end);
            }
            else
            {
                return new DateTimeInterval(availableInterval.Start, availableInterval.Start.Add(requiredDuration));
            }
        }

        return null;
    }

    /// <summary>
    /// The search begins at the later of start's midnight and the current time. Each free window is
    /// cut down to one slot of the required length taken from its start.
    /// </summary>
    public IReadOnlyList<DateTimeInterval> GetAvailableTimes(DateTime start, DateTime end,
        IEnumerable<long> employeeIds, long masterAppointmentId)
    {
        if (!employeeIds.Any()) return new[] { new DateTimeInterval(start, end) };
        var searchInterval = new DateTimeInterval(start.Date.Max(DateTime.Now),
            start.Date.Max(DateTime.Now).AddMonths(1));
        var requiredDuration = end - start;

        return GetAvailableTimeIntervals(searchInterval, requiredDuration, employeeIds, masterAppointmentId)
            .Select(x => new DateTimeInterval(x.Start, x.Start.Add(requiredDuration)))
            .ToList();
    }

    /// <summary>
    /// Sweep over sorted events: work time adds 1 while it lasts, and holidays, appointments and
    /// absences subtract 1 while they last. A gap is free only where the running count equals the
    /// number of ids passed. Example: A works 8–16, B works 9–17, and B is busy 10–11. The count
    /// reaches 2 at 9, drops at 10, returns at 11 and drops at 16, which gives the windows 9–10 and
    /// 11–16.
    /// </summary>
    private IReadOnlyList<DateTimeInterval> GetAvailableTimeIntervals(DateTimeInterval searchInterval,
        TimeSpan requiredDuration, IEnumerable<long> employeeIds, long masterAppointmentId)
    {
        var eventTimeAndCount = new List<Tuple<DateTime, int>>();

        foreach (var calendar in EmployeeDispositionFactory.WorkTimeInstance.GetEmployeeCalendars(employeeIds,
            searchInterval.Start, searchInterval.End))
        {
            // Work times are requested up to the day after the end date, so the last day is
            // covered in full.
            foreach (var workTime in calendar.GetWorkTimes(searchInterval.Start.Date, searchInterval.End.Date.AddDays(1)))
            {
                eventTimeAndCount.Add(new Tuple<DateTime, int>(workTime.Start, 1));
                eventTimeAndCount.Add(new Tuple<DateTime, int>(workTime.End, -1));
            }

            foreach (var holiday in calendar.GetHolidays(searchInterval.Start, searchInterval.End))
            {
                eventTimeAndCount.Add(new Tuple<DateTime, int>(holiday.Start, -1));
                eventTimeAndCount.Add(new Tuple<DateTime, int>(holiday.End, 1));
            }
        }

        foreach (var calendarInterval in LoadEmployeeCalendarIntervals(searchInterval.Start, searchInterval.End, employeeIds)
            .Where(x => x.MasterUniqueId.Id != masterAppointmentId && x.UniqueId.Id != masterAppointmentId)
            .ToList())
        {
            eventTimeAndCount.Add(new Tuple<DateTime, int>(calendarInterval.Interval.Start, -1));
            eventTimeAndCount.Add(new Tuple<DateTime, int>(calendarInterval.Interval.End, 1));
        }

        eventTimeAndCount.Sort((x1, x2) => x1.Item1.CompareTo(x2.Item1));
        var availableCount = 0;
        var availableIntervals = new List<DateTimeInterval>();
        // The loop stops before the last event because each window ends at the next event's time.
        for (var i = 0; i < eventTimeAndCount.Count - 1; i++)
        {
            availableCount += eventTimeAndCount[i].Item2;
            if (availableCount != employeeIds.Count()) continue;
            // Past time is cut off, and a gap shorter than the required duration is dropped.
            var start = eventTimeAndCount[i].Item1.Max(DateTime.Now);
            var end = eventTimeAndCount[i + 1].Item1;
            if (end - start < requiredDuration) continue;
            availableIntervals.Add(new DateTimeInterval(start, end));
        }

        return availableIntervals;
    }

    /// <summary>
    /// Keeps only attendees whose related item is an employee, with duplicate ids removed.
    /// </summary>
    private static IReadOnlyList<long> ToEmployeeIds(IEnumerable<AppointmentAttendee> attendees)
    {
        return attendees.Where(x => x.RelatedItemUniqueId.Boid == Organization.Objects.Employee.Id)
            .Select(x => x.RelatedItemUniqueId.Id).Distinct().ToList();
    }
}
}
