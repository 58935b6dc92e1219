/*
 * Exception for appointment conflicts; the constructor passes its single string argument unchanged
 * to the BW2Exception base.
 */
namespace Nortavex.Business.CRM.Activity.Appointments;

using OblaTec.BW2Global;

public class AppointmentConflictException : BW2Exception
{
    public AppointmentConflictException(string name)
        : base(name)
    {
    }
}
