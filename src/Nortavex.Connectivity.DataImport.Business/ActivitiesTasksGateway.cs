/*
 * Configures task activity imports on top of the shared activity gateway, changing only the target
 * object type and the required fields.
 */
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
            m_BOGUID = Nortavex.Business.Constants.Activities.Objects.Task.Guid;
            // This adds to, rather than replaces, any required fields listed when the base
            // constructor ran.
            m_RequiredFields.Add("Activity_DateStart");
        }
    }
}
