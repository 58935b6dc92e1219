using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// E-mails also need a start date.
    /// </summary>
    public class ActivitiesEmailsGateway : ActivitiesGateway, IGateway
    {
        public ActivitiesEmailsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = "25f94278-a862-405c-81ef-c1c8c59659b6";
            m_RequiredFields.Add("Activity_DateStart");
        }
    }
}
