using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Tasks also need a start date.
    /// </summary>
    public class ActivitiesTasksGateway : ActivitiesGateway, IGateway
    {
        public ActivitiesTasksGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = "d0021790-25e9-4648-9ec2-884273394b9c";
            m_RequiredFields.Add("Activity_DateStart");
        }
    }
}
