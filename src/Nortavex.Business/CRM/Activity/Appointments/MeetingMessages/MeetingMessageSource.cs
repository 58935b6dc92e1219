/*
 * Holds the values shared by meeting request and reply messages, which
 * MeetingMessageContentService turns into placeholders. A null RecurrencePattern adds no
 * recurrence text. Attendees is enumerated with Any and Select, so it must be set.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Activity.Appointments.MeetingMessages
{
    public class MeetingMessageSource
    {
        public int LanguageNumber { get; set; }
        public bool IsAllDay { get; set; }
        public DateTimeOffset Start { get; set; }
        public DateTimeOffset End { get; set; }
        public string TimeZoneName { get; set; }
        public string Location { get; set; }
        public string Subject { get; set; }
        public Nortavex.Business.Recurrence.Recurrence RecurrencePattern { get; set; }
        public AppointmentOrganizer Organizer { get; set; }
        public IEnumerable<AppointmentAttendee> Attendees { get; set; }
    }
}
