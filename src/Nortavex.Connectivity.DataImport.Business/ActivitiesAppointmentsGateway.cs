/*
 * Activity gateway for appointments: sets the appointment business object and, beyond the base
 * activity requirements, requires a start and an end date.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class ActivitiesAppointmentsGateway: ActivitiesGateway, IGateway
    {
        public ActivitiesAppointmentsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver): base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Activities.Objects.Appointment.Guid;
            m_RequiredFields.Add("Activity_DateStart");
            m_RequiredFields.Add("Activity_DateEnd");
        }
    }
}
