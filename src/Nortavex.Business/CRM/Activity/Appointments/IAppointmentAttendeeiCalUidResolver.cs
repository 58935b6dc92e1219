/*
 * Gives an attendee's calendar uid, with separate methods for occurrence, recurrence and single
 * appointment attendees as well as a general one.
 */
namespace Nortavex.Business.CRM.Activity.Appointments
{
    public interface IAppointmentAttendeeiCalUidResolver
    {
        string GetAttendeeICalUId(AppointmentAttendee attendee);
        string GetOccurrenceAttendeeICalUId(AppointmentAttendee occurrenceAttendee);
        string GetRecurrenceAttendeeICalUId(AppointmentAttendee recurrenceAttendee);
        string GetSingleAppointmentAttendeeICalUId(AppointmentAttendee appointmentAttendee);
    }
}
