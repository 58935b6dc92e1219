/*
 * Loads the calendar data of an appointment or of a recurring series into a read-only object that
 * describes the event for its attendees. Each of the two static loaders runs one SQL query for a
 * single id and maps the one expected row onto a new instance through the private setters. Each
 * throws ArgumentException when no row comes back. The series loader also builds a recurrence
 * pattern from the same result table, so callers get start, end, organizer, UID and visibility in
 * one object whichever source row it came from.
 */
using OblaTec.BW2Browser;
using System;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Recurrence;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public class AppointmentAttendeeEventSource :
        IAppointmentAttendeeEventSource
    {
        /// <summary>
        /// Private, so instances come only from the two loaders below, which fill the properties
        /// through object initializers.
        /// </summary>
        private AppointmentAttendeeEventSource()
        {


        }

        public string Subject { get; private set; }
        public string Location { get; private set; }
        public DateTime StartDate { get; private set; }
        public DateTime EndDate { get; private set; }
        public bool IsAllDay { get; private set; }

        /// <summary>
        /// GetByAppointmentId sets this and IsRecurrenceException to the same value: whether the
        /// activity links to a non-zero Activity_Recurrence_ID. GetByRecurrenceId sets both to
        /// false.
        /// </summary>
        public bool IsOccurrence { get; private set; }

        public bool IsRecurrenceException { get; private set; }
        /// <summary>
        /// The appointment loader reads this from CalendarActivity_DateOriginalStart; the series
        /// loader sets it to the series start date.
        /// </summary>
        public DateTime OriginalStartDate { get; private set; }

        public AppointmentOrganizer Organizer { get; private set; }

        /// <summary>
        /// Both loaders set this to true.
        /// </summary>
        public bool AffectsExistingAttendees { get; private set; }
        public string ICalUid { get; private set; }
        /// <summary>
        /// Only GetByRecurrenceId fills this; an instance from GetByAppointmentId keeps it null.
        /// </summary>
        public Business.Recurrence.Recurrence RecurrencePattern { get; private set; }
        public bool IsPublic { get; private set; }

        /// <summary>
        /// The inner JOIN means an activity without a twofCalendarActivities row yields no rows,
        /// and so the ArgumentException below.
        /// </summary>
        public static AppointmentAttendeeEventSource GetByAppointmentId(Portal portal, long appointmentId)
        {
            var query = string.Format(@"SELECT Activity_Location, Activity_Subject, Activity_AssignedTo_Personnel_ID, Activity_Master_Activity_ID
, Activity_DateStart, Activity_DateEnd, Activity_IsAllDay, Activity_Remarks
, Activity_CreatedAsParticipant, Activity_Recurrence_ID, Activity_Private_Dimension_ID
, CalendarActivity_CalendarUID, CalendarActivity_OrganizerEmail, CalendarActivity_OrganizerName, CalendarActivity_DateOriginalStart
FROM terpActivities
JOIN twofCalendarActivities ON CalendarActivity_ID = Activity_ID
WHERE Activity_ID = {0}", appointmentId);

            // SingleOrDefault throws if the id matches more than one row and yields null if it
            // matches none; the check below turns null into an exception.
            var result = portal.GetTableNoCacheUpdate(query).GetTableRows()
                .Select(r =>
                        {
                            // Zero means a standalone appointment; any other value marks it as
                            // part of a series.
                            var recurrenceId = Convert.ToInt64(r["Activity_Recurrence_ID"]);
                            var icalUid = r.AsString("CalendarActivity_CalendarUID");
                            // The organizer id pairs the assigned employee's id with the employee
                            // object id, so the organizer is recorded as an employee. IsPublic is
                            // true only when the private dimension equals the public security
                            // dimension id.
                            return new AppointmentAttendeeEventSource
                                   {
                                       Subject = Convert.ToString(r["Activity_Subject"]),
                                       Location = Convert.ToString(r["Activity_Location"]),
                                       StartDate = Convert.ToDateTime(r["Activity_DateStart"]),
                                       EndDate = Convert.ToDateTime(r["Activity_DateEnd"]),
                                       IsAllDay = Convert.ToBoolean(r["Activity_IsAllDay"]),
                                       IsOccurrence = recurrenceId != 0,

                                       IsRecurrenceException = recurrenceId != 0,
                                       OriginalStartDate = Convert.ToDateTime(r["CalendarActivity_DateOriginalStart"]),

                                       Organizer = new AppointmentOrganizer(Convert.ToString(r["CalendarActivity_OrganizerName"]),
                                                                            Convert.ToString(r["CalendarActivity_OrganizerEmail"]),
                                                                            new ItemUniqueId(Convert.ToInt64(r["Activity_AssignedTo_Personnel_ID"]),
                                                                                             Constants.Organization.Objects.Employee.Id)),
                                       ICalUid = icalUid,
                                       AffectsExistingAttendees = true,
                                       IsPublic = Convert.ToInt64(r["Activity_Private_Dimension_ID"]) == Constants.Common.Dimensions.SecurityPublic.Id
                                   };

                        })
                .SingleOrDefault();

            if (result == null) throw new ArgumentException($"Cannot load appointment by id {appointmentId}");
            return result;
        }

        /// <summary>
        /// Reads the series from terpRecurrences alone, with no calendar join. The result is never
        /// marked as an occurrence or an exception.
        /// </summary>
        public static AppointmentAttendeeEventSource GetByRecurrenceId(Portal portal, long recurrenceId)
        {
            var query = string.Format(@"SELECT Recurrence_Location, Recurrence_Subject, Recurrence_Personnel_ID
, Recurrence_DateStart, Recurrence_DateEnd, Recurrence_TimeStart, Recurrence_TimeEnd
, Recurrence_NoEndDate, Recurrence_Pattern_Dimension_ID, Recurrence_Interval, Recurrence_WeekDayPattern
, Recurrence_Day, Recurrence_Month_Dimension_ID, 
  Recurrence_Day_Dimension_ID, Recurrence_WeekDay_Dimension_ID, Recurrence_EndAfter
, Recurrence_IsAllDay, Recurrence_Remarks
, Recurrence_CreatedAsParticipant
, Recurrence_CalendarUID, Recurrence_OrganizerEmail, Recurrence_OrganizerName, Recurrence_Private_Dimension_ID
FROM terpRecurrences
WHERE Recurrence_ID = {0}", recurrenceId);

            var resultTable = portal.GetTableNoCacheUpdate(query);

            var result = resultTable.GetTableRows()
                .Select(r =>
                        {
                            // The series keeps its first day and its times of day in separate
                            // columns, and only TimeOfDay of the time columns is used. For
                            // example, TimeStart 09:30 and TimeEnd 10:15 give StartDate 09:30 and
                            // EndDate 10:15 on the start day. EndDate therefore uses the start
                            // day, not Recurrence_DateEnd.
                            var startDate = Convert.ToDateTime(r["Recurrence_DateStart"]);
                            var startTime = Convert.ToDateTime(r["Recurrence_TimeStart"]).TimeOfDay;
                            var endTime = Convert.ToDateTime(r["Recurrence_TimeEnd"]).TimeOfDay;
                            return new AppointmentAttendeeEventSource
                                   {
                                       Subject = Convert.ToString(r["Recurrence_Subject"]),
                                       Location = Convert.ToString(r["Recurrence_Location"]),
                                       StartDate = startDate + startTime,
                                       EndDate = startDate + endTime,
                                       IsAllDay = Convert.ToBoolean(r["Recurrence_IsAllDay"]),
                                       IsOccurrence = false,
                                        IsRecurrenceException = false,
                                       OriginalStartDate = startDate,
                                       Organizer = new AppointmentOrganizer(Convert.ToString(r["Recurrence_OrganizerName"]),
                                                                            Convert.ToString(r["Recurrence_OrganizerEmail"]),
                                                                            new ItemUniqueId(Convert.ToInt64(r["Recurrence_Personnel_ID"]),
                                                                            Constants.Organization.Objects.Employee.Id)),
                                       ICalUid = Convert.ToString(r["Recurrence_CalendarUID"]),
                                       AffectsExistingAttendees = true,
                                       IsPublic = Convert.ToInt64(r["Recurrence_Private_Dimension_ID"]) == Constants.Common.Dimensions.SecurityPublic.Id
                                   };

                        })
                .SingleOrDefault();

            if (result == null) throw new ArgumentException($"Cannot load appointment by id {recurrenceId}");

            // Runs only after the null check, and SingleOrDefault allowed at most one row, so row
            // 0 of the same table exists here.
            result.RecurrencePattern = RecurrenceFactory.CreateRecurrence(resultTable, 0, portal);

            return result;
        }
    }
}
