namespace Nortavex.Business.CRM.Activity.Appointments
{
    /// <summary>A customer's own IAppointmentAttendeeService that another part registers in the container; when one is
    /// registered, Startup serves IAppointmentAttendeeService with it in place of the built-in one.</summary>
    public interface ICustomAppointmentAttendeeService : IAppointmentAttendeeService
    {
    }
}
