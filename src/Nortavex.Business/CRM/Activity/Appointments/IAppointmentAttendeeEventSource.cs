/*
 * A read-only view of the appointment details that attendee events need: timing, recurrence state,
 * visibility, calendar uid and organizer.
 */
using System;

using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public interface IAppointmentAttendeeEventSource
    {
        string Subject { get; }
        string Location { get; }

        DateTime StartDate { get; }
        DateTime EndDate { get; }

        bool IsAllDay { get; }
        bool IsOccurrence { get; }
        bool IsRecurrenceException { get; }

        Recurrence.Recurrence RecurrencePattern { get; }

        bool IsPublic { get; }

        DateTime OriginalStartDate { get; }
        string ICalUid { get; }

        AppointmentOrganizer Organizer { get; }
        bool AffectsExistingAttendees { get; }
    }
}
