namespace Nortavex.Business.CRM.Activity.Appointments.AttendeeEvents
{
    /// <summary>A customer's own IAppointmentAttendeeEventService that another part registers in the container; when one is
    /// registered, Startup serves IAppointmentAttendeeEventService with it in place of the built-in one.</summary>
    public interface ICustomAppointmentAttendeeEventService : IAppointmentAttendeeEventService
    {
    }
}
