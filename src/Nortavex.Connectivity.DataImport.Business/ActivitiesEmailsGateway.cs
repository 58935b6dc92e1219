/*
 * Configures e-mail activity imports on top of the shared activity gateway, changing only the
 * target object type and the required fields.
 */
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
            m_BOGUID = Nortavex.Business.Constants.Activities.Objects.Email.Guid;
            // This is added after the base constructor has run, so any fields it already listed
            // stay required.
            m_RequiredFields.Add("Activity_DateStart");
        }
    }
}
