using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Phone calls need only the shared subject and assigned employee.
    /// </summary>
    public class ActivitiesPhonesGateway: ActivitiesGateway, IGateway
    {
        public ActivitiesPhonesGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            m_BOGUID = "bb6f9add-944b-4594-9981-5a297a986902";
        }
    }
}
