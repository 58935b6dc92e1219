using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Appointments also need both a start and an end date.
    /// </summary>
    public class ActivitiesAppointmentsGateway: ActivitiesGateway, IGateway
    {
        public ActivitiesAppointmentsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver): base(p, config, resolver, itemResolver)
        {
            m_BOGUID = "7dd6f515-f455-4549-8a74-b4e4f8576d69";
            m_RequiredFields.Add("Activity_DateStart");
            m_RequiredFields.Add("Activity_DateEnd");
        }
    }
}
