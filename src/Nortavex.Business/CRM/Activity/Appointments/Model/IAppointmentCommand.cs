namespace Nortavex.Business.CRM.Activity.Appointments.Model
{
    /// <summary>
    /// One step of saving or deleting an appointment, built by AppointmentCommandBuilder; the
    /// executor tells the steps apart by their class.
    /// </summary>
    public interface IAppointmentCommand
    {
    }
}
