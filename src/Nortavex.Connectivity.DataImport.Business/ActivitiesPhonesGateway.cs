/*
 * Activity gateway for telephone calls; it only selects the telephone call business object and
 * keeps the base activity rules.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class ActivitiesPhonesGateway: ActivitiesGateway, IGateway
    {
        public ActivitiesPhonesGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = Nortavex.Business.Constants.Activities.Objects.TelephoneCall.Guid;
        }
    }
}
